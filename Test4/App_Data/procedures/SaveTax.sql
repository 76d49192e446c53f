-- Saves the customer's tax record once (a second call updates it): @flagSabt 1 new, 2 updated; @IDOutPut its ID.
CREATE PROCEDURE dbo.SaveTax @CodeMoshtari nvarchar(50), @privateKey nvarchar(max), @memory nvarchar(max), @flagSabt int OUTPUT, @IDOutPut int OUTPUT AS
BEGIN
  SET @IDOutPut = (SELECT TOP (1) ID FROM draravio_moadian.tblTax WHERE CodeMoshtari = @CodeMoshtari)
  IF @IDOutPut IS NULL
  BEGIN
    INSERT INTO draravio_moadian.tblTax(CodeMoshtari, privateKey, memory) VALUES(@CodeMoshtari, @privateKey, @memory)
    SET @IDOutPut = SCOPE_IDENTITY()
    SET @flagSabt = 1
  END
  ELSE
  BEGIN
    UPDATE draravio_moadian.tblTax SET privateKey = @privateKey, memory = @memory WHERE ID = @IDOutPut
    SET @flagSabt = 2
  END
END
