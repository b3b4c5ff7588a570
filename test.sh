#!/bin/bash
# Builds every part and runs all the tests, after installing what a fresh Debian machine lacks and
# starting the servers that the tests talk to: Debian's aiosmtpd on 127.0.0.1:25 (where Mono's
# System.Web.Mail sends) and the SMS provider stand-in stubs/sms_provider.py on 127.0.0.1:8089
# (where the UrlSmsProvider setting points). stubs/cmd.exe goes on the PATH, and Mono's EventLog
# keeps the machine event log as files in a folder of the run.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! /usr/bin/python3 -c "import aiosmtpd" 2>/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-complete xvfb xauth python3-aiosmtpd
fi
export MONO_IOMAP=all
RUN_DIR=$(mktemp -d)
export GENERIC_MAILBOX=$RUN_DIR/mailbox GENERIC_SMS_LOG=$RUN_DIR/sms.txt
export MONO_EVENTLOG_TYPE=local:$RUN_DIR/eventlog PATH=$PWD/stubs:$PATH
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$GENERIC_MAILBOX" &
/usr/bin/python3 stubs/sms_provider.py 8089 "$GENERIC_SMS_LOG" &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
xvfb-run -a dotnet test Generic.slnx
