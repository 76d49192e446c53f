-- Registers (@flag = 1) or cancels (@flag = 0) @CodeMoshtari for webinar @WebinarID; one registration each.
CREATE PROCEDURE dbo.WebinarRes @CodeMoshtari nvarchar(50), @Shomare nvarchar(20), @WebinarID int, @flag int, @Res varchar(2000) OUTPUT AS
BEGIN
  IF NOT EXISTS (SELECT ID FROM tblWebinar WHERE ID = @WebinarID)
    SET @Res = 'No Result'
  ELSE IF @flag = 1 AND EXISTS (SELECT ID FROM tblWebinarRes WHERE fldWebinarID = @WebinarID AND fldCodeMoshtari = @CodeMoshtari)
    SET @Res = 'Exist'
  ELSE IF @flag = 1
  BEGIN
    INSERT INTO tblWebinarRes(fldWebinarID, fldCodeMoshtari, fldShomare) VALUES(@WebinarID, @CodeMoshtari, @Shomare)
    SET @Res = 'Ok'
  END
  ELSE
  BEGIN
    DELETE FROM tblWebinarRes WHERE fldWebinarID = @WebinarID AND fldCodeMoshtari = @CodeMoshtari
    SET @Res = CASE WHEN @@ROWCOUNT > 0 THEN 'Ok' ELSE 'No Result' END
  END
END
