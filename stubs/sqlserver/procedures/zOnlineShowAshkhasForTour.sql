-- Plain stand-in for the accounting program's procedure (not the real one): the customers of a group, or one customer, to put on a visit tour.
CREATE PROCEDURE dbo.zOnlineShowAshkhasForTour @CodeGroup nvarchar(50), @CodeTafzili nvarchar(50)
AS
BEGIN
    SELECT fldCodeTafzili, fldSharheTafzili, fldCodeGroup FROM tblTafzili
    WHERE (@CodeGroup = '' OR fldCodeGroup = @CodeGroup) AND (@CodeTafzili = '' OR fldCodeTafzili = @CodeTafzili)
    ORDER BY fldCodeTafzili
END
