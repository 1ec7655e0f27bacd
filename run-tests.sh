#!/usr/bin/env bash
# As root, on a clean checkout: installs what is missing (Mono, Postfix, Dovecot), starts the
# local mail servers and the SMS stand-in, then builds both parts and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
if ! dpkg -s mono-complete >/dev/null 2>&1; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete
fi
bash servers/mail-setup.sh
bash stubs/start-sms-stub.sh
trap 'pkill -f "SmsAlertStub.exe 8089 " || true' EXIT
# clsEnviarCorreuNet splits paths at "\", as on Windows; Mono maps such paths with this.
export MONO_IOMAP=all
dotnet test tests/BackEnd.Tests
