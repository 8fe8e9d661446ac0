#!/usr/bin/env bash
# Publishes a version of the stand-in data service (stubs/DataService) as the suite's servers would:
# builds it with that version, zips its output (the exe and the libraries it needs) into the FTP
# server's /uts_Manager/AUTS/Service/, and writes its software-update row. A version that is already
# zipped is not built again, so its MD5 stays what clients may have cached.
# Usage: publish.sh VERSION, four numbers as the service reports its version (1.0.1.0).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
version=${1:-}
[[ $version =~ ^[0-9]+\.[0-9]+\.[0-9]+\.[0-9]+$ ]] || { echo "usage: $0 VERSION (as 1.0.1.0)" >&2; exit 2; }
name=DataService
package=${name}_$version.zip
zip=${UTS_FTP_ROOT:-/srv/uts-ftp}/uts_Manager/AUTS/Service/$package

if [ ! -f "$zip" ]; then
  out=$(mktemp -d)
  dotnet build "$here/DataService" -c Release -p:Version="$version" -o "$out" -v q -nologo
  (cd "$out" && /usr/bin/python3 -m zipfile -c "$zip" *)
  rm -rf "$out"
fi
md5=$(md5sum "$zip" | cut -d' ' -f1)
mysql -e "SET @name='$name', @version='$version', @md5='$md5', @package='$package';
  PREPARE publish FROM 'REPLACE INTO uts_public.SwUpdate (ProductName, LastVersion, PackageMd5, PackageName) VALUES (?, ?, ?, ?)';
  EXECUTE publish USING @name, @version, @md5, @package;"
echo "published $package"
