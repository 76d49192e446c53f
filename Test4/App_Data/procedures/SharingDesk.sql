-- The sharing desk hosts, newest first.
CREATE PROCEDURE dbo.SharingDesk AS
BEGIN
  SELECT Id, fldHostID, flddatetime FROM tblSharingDesk ORDER BY Id DESC
END
