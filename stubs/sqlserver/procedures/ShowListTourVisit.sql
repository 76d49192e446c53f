-- Plain stand-in for the accounting program's procedure (not the real one): a visitor's tour rows, for one day and sender type when given.
CREATE PROCEDURE dbo.ShowListTourVisit @CodeVisitor nvarchar(50), @Day nvarchar(20), @Type nvarchar(20)
AS
BEGIN
    SELECT t.fldCodeVisitor, t.fldCodeTafzili, a.fldSharheTafzili, t.fldDay, t.fldDateVisit, t.fldType
    FROM tblTourVisitor t LEFT JOIN tblTafzili a ON a.fldCodeTafzili = t.fldCodeTafzili
    WHERE t.fldCodeVisitor = @CodeVisitor AND (@Day = '' OR t.fldDay = @Day) AND (@Type = '' OR t.fldType = @Type)
    ORDER BY t.ID
END
