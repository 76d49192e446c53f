#!/usr/bin/env bash
# Stands in for the upload FTP server (not the real thing): Debian's pyftpdlib on 127.0.0.1:21 under
# the host name that UploadTicketAttachmentToFtp rewrites (an /etc/hosts entry), user "ftpuser",
# password "ftppass", files under .run/ftp; start.sh's nginx serves them at http://<host>/parsikdesk/.
# Registers itself in zomorodo_user.TblMainFTP when that table has no row (the SQL stand-in runs first).
set -e
cd "$(dirname "$0")/../.."
host=dl.veltevel.ir
grep -qE "^127\.0\.0\.1[[:space:]].*\b$host\b" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts || echo "warning: cannot add $host to /etc/hosts" >&2
mkdir -p .run/ftp
setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -w -u ftpuser -P ftppass -d .run/ftp >.run/ftp.log 2>&1 &
echo $! >.run/ftp.pid
csharp -r:System.Data -e 'using (var c = new System.Data.SqlClient.SqlConnection("Data Source=127.0.0.1;Initial Catalog=zomorodo_online;User ID=ftp;Password=ftp")) {
  var k = new System.Data.SqlClient.SqlCommand("IF NOT EXISTS (SELECT 1 FROM zomorodo_user.TblMainFTP) INSERT INTO zomorodo_user.TblMainFTP(fldAddressFtp, fldUser, fldPass) VALUES(@a, @u, @p)", c);
  k.Parameters.AddWithValue("@a", "ftp://'$host'/"); k.Parameters.AddWithValue("@u", "ftpuser"); k.Parameters.AddWithValue("@p", "ftppass");
  c.Open(); k.ExecuteNonQuery(); }'
