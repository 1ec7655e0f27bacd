#!/usr/bin/env bash
# Builds and (re)starts the SMS web service stand-in on 127.0.0.1:8089 for the account
# backend / secret, in the background; its log goes to /tmp/sms-stub.log.
set -euo pipefail
cd "$(dirname "$0")/SmsAlertStub"
dotnet build -nologo -v q SmsAlertStub.vbproj
pkill -f "SmsAlertStub.exe 8089 " || true
nohup mono bin/Debug/net48/SmsAlertStub.exe 8089 backend secret </dev/null >/tmp/sms-stub.log 2>&1 &
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/8089) 2>/dev/null && exit 0
  sleep 0.2
done
echo "the SMS stand-in did not start; see /tmp/sms-stub.log" >&2
exit 1
