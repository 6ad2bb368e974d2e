#!/bin/bash
# Runs dranoNor against the stand-ins under stubs/: MariaDB with the cs2002 schema, and the
# reception service stand-in on this machine.
#   ./run.sh test      build, then run the tests
#   ./run.sh example   build, then start the example (the EMR's part)
set -euo pipefail
cd "$(dirname "$0")"
# The clinic keeps Korean time (see stubs/cs2002.sql).
export TZ=Asia/Seoul
export RECEPTION_URL=http://127.0.0.1:${RECEPTION_PORT:-18480}
export CS2002="server=127.0.0.1;port=3306;database=cs2002;user id=dranonor;password=dranonor"
export HOSPITAL_ID=hospital-1 HOSPITAL_PW=password-1 EMR_KEY=emr-key-1 YOYANGNO=12345678
# Without a display the forms go to a virtual one.
X=""
[ -n "${DISPLAY:-}" ] || X="xvfb-run -a"

mysqladmin ping >/dev/null 2>&1 || service mariadb start
mysql < stubs/cs2002.sql

listening() { (exec 3<>"/dev/tcp/127.0.0.1/${RECEPTION_URL##*:}") 2>/dev/null; }
if ! listening; then
  dotnet build stubs/reception -v q -nologo
  mono stubs/reception/bin/Debug/net48/Reception.exe "${RECEPTION_URL##*:}" "$HOSPITAL_ID" "$HOSPITAL_PW" "$EMR_KEY" "$YOYANGNO,click001" &
  trap "kill $!" EXIT
  until listening; do sleep 0.2; done
fi

case "${1:-}" in
test)
  dotnet build tests -v q -nologo
  runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
  $X mono "$runner" tests/bin/Debug/net48/dranoNor.Tests.dll ;;
example)
  mysql < example/sample.sql
  dotnet build example -v q -nologo
  $X mono example/bin/Debug/net48/Example.exe "$RECEPTION_URL" "$CS2002" "$HOSPITAL_ID" "$HOSPITAL_PW" "$EMR_KEY" "$YOYANGNO" ;;
*)
  echo "usage: ./run.sh test|example" >&2; exit 2 ;;
esac
