#!/usr/bin/env bash
# Test setup for the SFTP tests (run as root): the user "rennoren" with password "rennoren-pw"
# and the remote folder /rennoren that SVC's SFtp calls use.
set -eu
id rennoren >/dev/null 2>&1 || useradd -M -s /bin/sh rennoren
echo 'rennoren:rennoren-pw' | chpasswd
mkdir -p /rennoren /run/sshd
chown rennoren /rennoren
