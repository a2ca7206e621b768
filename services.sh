#!/usr/bin/env bash
# Starts what the library uses on this machine (run as root): MariaDB holding the classift database,
# its user and the sendmail table (src/sendmail.sql), and the SMTP server on 127.0.0.1:25, which
# prints every mail it receives into /tmp/classift-smtp.log.
set -eu
cd "$(dirname "$0")"
mysqladmin ping >/dev/null 2>&1 || /etc/init.d/mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS classift; CREATE USER IF NOT EXISTS 'classift'@'localhost' IDENTIFIED BY 'classift'; GRANT ALL ON classift.* TO 'classift'@'localhost';"
mysql classift < src/sendmail.sql
if ! (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null; then
  nohup /usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Debugging >> /tmp/classift-smtp.log 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null && break; sleep 0.2; done
fi
