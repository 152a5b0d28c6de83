#!/bin/bash
# Starts and stops the test stand-ins: a private MariaDB instance (socket only), the SQL Server
# stand-in (SqlServer/, TDS on 127.0.0.1:14330) and the head-office service stand-in
# (HeadOffice/, https://127.0.0.1:8443, store file $HO_STORE). Usage: services.sh start|stop
# State (data, logs, pids, builds): $STUB_STATE, default ${TMPDIR:-/tmp}/branchsync-stubs.
cd "$(dirname "$0")"
S=${STUB_STATE:-${TMPDIR:-/tmp}/branchsync-stubs}
mkdir -p "$S"
up() { for i in $(seq 60); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done; echo "not up: $*" >&2; return 1; }
port() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
bg() { nohup "${@:2}" >"$S/$1.log" 2>&1 & echo $! >"$S/$1.pid"; }
case "$1" in
start)
  bash services.sh stop
  for p in SqlServer HeadOffice; do
    [ -f $p/$p.vbproj ] || continue
    dotnet build -c Release -nologo -v q -o "$S/bin/$p" $p/$p.vbproj >"$S/build-$p.log" 2>&1 || { cat "$S/build-$p.log"; exit 1; }
  done
  [ -d "$S/db/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$S/db" \
    --auth-root-authentication-method=normal >"$S/install.log" 2>&1 || { cat "$S/install.log"; exit 1; }
  bg mariadb mariadbd --no-defaults --user=root --datadir="$S/db" --socket="$S/mysql.sock" \
    --skip-networking --lower-case-table-names=1 --character-set-server=utf8mb4 \
    --collation-server=utf8mb4_general_ci
  up mariadb-admin --no-defaults -S "$S/mysql.sock" -uroot ping || exit 1
  bg sqlserver dotnet "$S/bin/SqlServer/SqlServer.dll" "$S/mysql.sock"
  up port 14330 || exit 1
  if [ -f "$S/bin/HeadOffice/HeadOffice.dll" ]; then
    HO_STORE=${HO_STORE:-$S/ho-store.json}
    [ -f "$HO_STORE" ] || echo '{}' >"$HO_STORE"
    bg headoffice dotnet "$S/bin/HeadOffice/HeadOffice.dll" "$HO_STORE"
    up port 8443 || exit 1
  fi ;;
stop)
  for n in headoffice sqlserver mariadb; do
    [ -f "$S/$n.pid" ] || continue
    p=$(cat "$S/$n.pid"); kill $p 2>/dev/null && for i in $(seq 30); do kill -0 $p 2>/dev/null || break; sleep 1; done
    rm -f "$S/$n.pid"
  done ;;
*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
