-- The back end's own procedure: stores a payment row in T1, unpaid, and returns its Id.
CREATE PROCEDURE dbo.InsertPay @Name nvarchar(200), @Mobile nvarchar(50), @Price nvarchar(50), @Link nvarchar(500),
    @flagSabt int OUTPUT, @IDOutPut int OUTPUT
AS
BEGIN
    INSERT INTO dbo.T1(Name, Mobile, Price, Link, IsPay, fldLastDateUpdate) VALUES(@Name, @Mobile, @Price, @Link, 0, GETDATE());
    SET @IDOutPut = SCOPE_IDENTITY();
    SET @flagSabt = 1;
END
