#!/bin/bash
# Builds and starts the web/mail stand-in (stubs/WebServices) in the background; waits for its HTTP and SMTP ports.
set -e
export WEBSTUB_PORT=${WEBSTUB_PORT:-8089} WEBSTUB_SMTP_PORT=${WEBSTUB_SMTP_PORT:-2525} WEBSTUB_MAIL_DIR=${WEBSTUB_MAIL_DIR:-/tmp/webstub-mail}
up() { (echo > /dev/tcp/127.0.0.1/$WEBSTUB_PORT && echo > /dev/tcp/127.0.0.1/$WEBSTUB_SMTP_PORT) 2>/dev/null; }
up && { echo "web stand-in already running on $WEBSTUB_PORT"; exit 0; }
dir=$(cd "$(dirname "$0")/WebServices" && pwd)
dotnet build "$dir/WebServices.csproj" -c Release -o "$dir/bin/out" -nologo -v q
nohup dotnet "$dir/bin/out/WebServices.dll" > "${WEBSTUB_LOG:-/tmp/webstub.log}" 2>&1 &
echo $! > /tmp/webstub.pid
for i in $(seq 60); do up && { echo "web stand-in on 127.0.0.1:$WEBSTUB_PORT, SMTP on $WEBSTUB_SMTP_PORT, mail in $WEBSTUB_MAIL_DIR"; exit 0; }; sleep 0.5; done
echo "web stand-in did not start (see ${WEBSTUB_LOG:-/tmp/webstub.log})" >&2; exit 1
