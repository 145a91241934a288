#!/bin/bash
# Starts what the program needs on this machine: MariaDB on 127.0.0.1:3306 (user wisp / wisp), a PDF
# printer (CUPS) and the stand-ins of stubs/; writes the program's rack-server settings (config.json) pointing at them.
set -u
cd "$(dirname "$0")"
if ! mysqladmin -uroot ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe --bind-address=127.0.0.1 >/tmp/mysqld-wisp.log 2>&1 &)
    for i in $(seq 60); do mysqladmin -uroot ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -uroot -e "CREATE USER IF NOT EXISTS 'wisp'@'localhost' IDENTIFIED BY 'wisp';
  CREATE USER IF NOT EXISTS 'wisp'@'127.0.0.1' IDENTIFIED BY 'wisp';
  GRANT ALL ON *.* TO 'wisp'@'localhost' WITH GRANT OPTION; GRANT ALL ON *.* TO 'wisp'@'127.0.0.1' WITH GRANT OPTION;" || exit 1
# The printer for receipts and reports: a PDF printer of CUPS (printer-driver-cups-pdf).
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 20); do lpstat -r >/dev/null 2>&1 && break; sleep 0.5; done
lpstat -v PDF >/dev/null 2>&1 || { lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null; lpadmin -d PDF; }
mkdir -p /usr/share/Wisp
[ -f /usr/share/Wisp/config.json ] ||
    echo '{"servidor": "127.0.0.1", "servidor_vpn": "127.0.0.1", "puerto": 8080, "puerto_lector": 8098}' > /usr/share/Wisp/config.json
bash stubs/start.sh
