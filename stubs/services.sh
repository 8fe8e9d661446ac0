#!/usr/bin/env bash
# Sets up on this machine what the update service talks to, in place of the suite's servers: MariaDB
# with the public database (UTS_Core/UtsPublic.sql) and its user, the FTP server that holds the
# packages (pyftpdlib), the suite's settings in Mono's registry, and a licence file. That file is
# unsigned: no licence key exists here, so a start stops at the licence check. Safe to run again.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=${UTS_ROOT:-/srv/uts}
ftp_root=${UTS_FTP_ROOT:-/srv/uts-ftp}

if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
mysql < "$here/../UTS_Core/UtsPublic.sql"
mysql -e "CREATE USER IF NOT EXISTS 'uts'@'%' IDENTIFIED BY 'uts';
  GRANT ALL ON uts_public.* TO 'uts'@'%';
  INSERT IGNORE INTO uts_public.DataServiceList (DsIndex) VALUES (1);"

mkdir -p "$ftp_root/uts_Manager/AUTS/Service" "$root"
if ! pgrep -f "pyftpdlib .*-p 2121" >/dev/null; then
  nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u uts -P uts -d "$ftp_root" >/tmp/uts-ftp.log 2>&1 &
fi

key=/etc/mono/registry/LocalMachine/software/uts
mkdir -p "$key"
{
  echo "<values>"
  for pair in "RootPath=$root" DataServiceName=DataService DataServiceIndex=1 DataServicePort=9100 \
      FtpHost=127.0.0.1 DbHost=127.0.0.1 "LicenseFilePath=$root/License.lic" "UpdateServiceDirPath=$root/UpdateService"; do
    echo "<value name=\"${pair%%=*}\" type=\"string\">${pair#*=}</value>"
  done
  echo "</values>"
} > "$key/values.xml"

printf '%s\n' VendorName=Local FtpPort=2121 FtpUser=uts FtpPwd=uts DbPort=3306 DbUser=uts DbPwd=uts > "$root/License.lic"
