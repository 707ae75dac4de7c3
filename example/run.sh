#!/usr/bin/env bash
# Starts EachSender on this folder's example, as its caller would: bulk mail (CallFormNumber 1)
# to three customers over a local SMTP server on 127.0.0.1:2525 (Debian's python3-aiosmtpd, which
# prints each mail it gets). Needs a display: run it under xvfb-run or on a desktop.
set -e
here=$(cd "$(dirname "$0")" && pwd)
app="$here/../src/bin/Debug/net48"
[ -f "$app/EachSender.exe" ] || dotnet build "$here/../src/EachSender.vbproj"
mkdir -p "$app/db" "$app/log"
for db in C7ProDB C7ProMailDB; do rm -f "$app/db/$db.mdb"; sqlite3 "$app/db/$db.mdb" < "$app/db/$db.sql"; done
sqlite3 "$app/db/C7ProDB.mdb" < "$here/seed.sql"
log="$app/log/C_2000-$(date +%Y%m).log"; rm -f "$log"; sqlite3 "$log" < "$app/log/LogData.sql"
cp "$here"/Example*SendMailList.xml "$here/example_attachment.txt" "$app/"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 & smtp=$!
trap 'kill $smtp' EXIT
sleep 1
cd "$app" && MONO_IOMAP=all mono EachSender.exe 1 Example num: 0
