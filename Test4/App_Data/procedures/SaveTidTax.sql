-- Records the customer's tax record ID as its confirmed id (fldShenaseOK); @flagSabt that id, 0 with no record.
CREATE PROCEDURE dbo.SaveTidTax @CodeMoshtari nvarchar(50), @flagSabt int OUTPUT AS
BEGIN
  UPDATE draravio_moadian.tblTax SET fldShenaseOK = ID WHERE CodeMoshtari = @CodeMoshtari
  SET @flagSabt = ISNULL((SELECT TOP (1) fldShenaseOK FROM draravio_moadian.tblTax WHERE CodeMoshtari = @CodeMoshtari), 0)
END
