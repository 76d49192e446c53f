-- The webinars from @date on (@id = 0) or the one webinar @id, with the number registered and whether @CodeMoshtari is.
CREATE PROCEDURE dbo.GetWebinarInfo @date nvarchar(20), @id int, @CodeMoshtari nvarchar(50) AS
BEGIN
  SELECT w.ID, w.fldOnvan, w.fldDate, w.fldLink,
    (SELECT COUNT(*) FROM tblWebinarRes r WHERE r.fldWebinarID = w.ID) AS fldTedad,
    (SELECT COUNT(*) FROM tblWebinarRes r WHERE r.fldWebinarID = w.ID AND r.fldCodeMoshtari = @CodeMoshtari) AS fldSabt
  FROM tblWebinar w
  WHERE (@id = 0 AND w.fldDate >= @date) OR w.ID = @id
  ORDER BY w.fldDate
END
