#!/usr/bin/env bash
# Ends the FTP stand-in that start.sh beside it started.
cd "$(dirname "$0")/../.."
if [ -f .run/ftp.pid ]; then kill "$(cat .run/ftp.pid)" 2>/dev/null; rm -f .run/ftp.pid; fi
