#!/usr/bin/env bash
# Stands in for the upload FTP server that zomorodo_user.TblMainFTP names: Debian's pyftpdlib on
# ftp://127.0.0.1:2121, user "ftpuser", password "ftppass", files under .run/ftp.
set -e
cd "$(dirname "$0")/../.."
mkdir -p .run/ftp
setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -u ftpuser -P ftppass -d .run/ftp >.run/ftp.log 2>&1 &
echo $! >.run/ftp.pid
