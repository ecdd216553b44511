#!/usr/bin/env bash
# Starts the phone's mail servers on this machine, as root: Debian's exim4 takes mail over SMTP
# and delivers it to local users, dovecot serves it over POP3. Installs them when missing and
# creates the mailbox user of src/data/Setting.txt with its password.
set -eu
cd "$(dirname "$0")"
if ! command -v exim4 >/dev/null || ! command -v dovecot >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y exim4-daemon-light dovecot-pop3d
fi
# Setting.txt's values, as Form1 reads them: "/" lines and empty lines skipped, each trimmed.
mapfile -t values < <(grep -v -e '^/' -e '^[[:space:]]*$' src/data/Setting.txt | sed 's/^[[:space:]]*//; s/[[:space:]]*$//')
user=${values[5]}
id "$user" >/dev/null 2>&1 || useradd -m "$user"
echo "$user:${values[6]}" | chpasswd
pgrep -x exim4 >/dev/null || exim4 -bd -q30m
pgrep -x dovecot >/dev/null || dovecot
