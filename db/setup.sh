#!/usr/bin/env bash
# Installs and starts what the library and its tests need on a clean Debian machine (MariaDB as the
# stand-in for SQL Server, cupsd with a PDF queue as the printer, libgdiplus and fonts for
# System.Drawing, poppler-utils to read the printed PDF files back), then loads the database from
# db/*.sql: the tables, views and procedures of each area, then the example data set (db/zz-data.sql).
set -euo pipefail
cd "$(dirname "$0")"

need=()
command -v mariadbd >/dev/null 2>&1 || command -v mysqld >/dev/null 2>&1 || need+=(mariadb-server)
command -v cupsd >/dev/null 2>&1 || need+=(cups)
[ -e /usr/lib/cups/backend/cups-pdf ] || need+=(printer-driver-cups-pdf)
[ -e /usr/lib/libgdiplus.so ] || [ -e /usr/lib/x86_64-linux-gnu/libgdiplus.so.0 ] || need+=(libgdiplus)
[ -d /usr/share/fonts/truetype/liberation ] || need+=(fonts-liberation)
command -v pdftotext >/dev/null 2>&1 || need+=(poppler-utils)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

# MariaDB, names case-insensitive as on SQL Server.
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:root /run/mysqld
  setsid nohup mysqld_safe --user=mysql --lower-case-table-names=1 >/dev/null 2>&1 &
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi

# cupsd with a default queue "PDF" that writes each job as a PDF file.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  setsid nohup /usr/sbin/cupsd -f >/dev/null 2>&1 &
  for _ in $(seq 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
if ! lpstat -p PDF >/dev/null 2>&1; then
  lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
fi
lpadmin -d PDF

# The database, loaded anew.
mariadb -e "DROP DATABASE IF EXISTS ede; DROP DATABASE IF EXISTS ref; DROP DATABASE IF EXISTS stats; DROP DATABASE IF EXISTS dbo;
  CREATE DATABASE ede; CREATE DATABASE ref; CREATE DATABASE stats; CREATE DATABASE dbo;
  CREATE USER IF NOT EXISTS 'lordaren'@'%' IDENTIFIED BY 'lordaren';
  CREATE USER IF NOT EXISTS 'lordaren'@'localhost' IDENTIFIED BY 'lordaren';
  GRANT ALL ON ede.* TO 'lordaren'@'%'; GRANT ALL ON ref.* TO 'lordaren'@'%'; GRANT ALL ON stats.* TO 'lordaren'@'%'; GRANT ALL ON dbo.* TO 'lordaren'@'%';
  GRANT ALL ON ede.* TO 'lordaren'@'localhost'; GRANT ALL ON ref.* TO 'lordaren'@'localhost'; GRANT ALL ON stats.* TO 'lordaren'@'localhost'; GRANT ALL ON dbo.* TO 'lordaren'@'localhost';"
for f in *.sql; do
  mariadb --default-character-set=utf8mb4 < "$f"
done
