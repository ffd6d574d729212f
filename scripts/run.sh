#!/bin/bash
# Builds and runs the project on Debian with Mono and the stand-ins of stubs/ (see README.md).
#   scripts/run.sh test      build everything, start what the tests need, run all tests
#   scripts/run.sh dialog    start the settings dialog (under Xvfb when there is no display)
#   scripts/run.sh install   run the service's installer with Mono's installutil
#   scripts/run.sh service   start PostgreSQL, the stand-ins, an office database and the service
#   scripts/run.sh stop      stop the service and the stand-ins
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
run=/tmp/ixrilia
mkdir -p $run/eventlog
export PATH=$root/stubs/bin:$PATH MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en TZ=Europe/Rome LANG=it_IT.UTF-8
export MONO_EVENTLOG_TYPE=local:$run/eventlog IXRILIA_LOCK=$run/IxriLia.lock
export SQL_PORT=${SQL_PORT:-14330} SA_PASSWORD=${SA_PASSWORD:-Sa-Password1} CAL_PORT=${CAL_PORT:-8085}
export CALENDAR_TOKEN=${CALENDAR_TOKEN:-ya29.stand-in-token}
export GOOGLE_CALENDAR_BASE_URI=http://127.0.0.1:$CAL_PORT/calendar/v3/
exe=$root/001_IxriLia/src/bin/Debug/net48/IxriLia.exe

build() { for p in stubs/SqlServer stubs/sqlcmd stubs/CalendarServer 001_IxriLia/src 002_PelraNix/src "$@"; do
  dotnet build -v q --nologo "$root/$p" >$run/build.log 2>&1 || { cat $run/build.log; exit 1; }; done; }

wait_port() { for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.2; done; echo "port $1 not open"; exit 1; }

standins() {
  LANG=C pg_ctlcluster 15 main start 2>/dev/null || true
  LANG=C su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='root'\"" | grep -q 1 || LANG=C su postgres -c "createuser -s root"
  (exec 3<>/dev/tcp/127.0.0.1/$SQL_PORT) 2>/dev/null || {
    nohup dotnet $root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port $SQL_PORT --password "$SA_PASSWORD" >$run/sqlserver.log 2>&1 &
    echo $! >$run/sqlserver.pid; }
  (exec 3<>/dev/tcp/127.0.0.1/$CAL_PORT) 2>/dev/null || {
    nohup dotnet $root/stubs/CalendarServer/bin/Debug/net10.0/CalendarServer.dll $CAL_PORT "$CALENDAR_TOKEN" >$run/calendar.log 2>&1 &
    echo $! >$run/calendar.pid; }
  wait_port $SQL_PORT; wait_port $CAL_PORT
}

display() { [ -n "$DISPLAY" ] && return; export DISPLAY=:99; pgrep -x Xvfb >/dev/null || { Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 & sleep 1; }; }

stop_all() { net stop IxriLia >/dev/null || true; for s in sqlserver calendar; do [ -f $run/$s.pid ] && kill $(cat $run/$s.pid) 2>/dev/null; rm -f $run/$s.pid; done; true; }

case "$1" in
test)
  build 001_IxriLia/test 002_PelraNix/test
  standins; display
  trap stop_all EXIT
  dotnet test --no-build --nologo "$root/002_PelraNix/test" "${@:2}" && dotnet test --no-build --nologo "$root/001_IxriLia/test" "${@:2}" ;;
dialog)
  build; display
  mono $root/002_PelraNix/src/bin/Debug/net48/PelraNix.exe ;;
install)
  build
  cd $(dirname $exe) && mono /usr/lib/mono/4.5/installutil.exe IxriLia.exe ;;
service)
  build; standins
  sql() { sqlcmd -S 127.0.0.1,$SQL_PORT -U sa -P "$SA_PASSWORD" "$@"; }
  sql -Q "SELECT name FROM sysdatabases" | grep -qix studio || {
    sql -Q "CREATE DATABASE Studio"
    sql -d Studio -i $root/001_IxriLia/schema.sql
    sql -d Studio -Q "INSERT INTO Studi VALUES ('01', '01234567890'); INSERT INTO Paragenerali VALUES ('01', '');
      INSERT INTO TipiScadenze VALUES (1, 'Udienza'), (2, 'Data esame'), (3, 'Scadenza periodica'), (4, 'Impegno personale'), (5, 'Cancelleria');
      INSERT INTO AnaPrat (CodStudio, Codice, NumeroRG, Avvocato) VALUES ('01', 'CONFL', '1/2026', 'AB');
      INSERT INTO Abilitazioni VALUES ('01', 'AB', 1, 1, 1, 1, 1, 0); INSERT INTO Parti VALUES ('01', '1', 'Rossi'); INSERT INTO LinkerParti VALUES ('01', 'CONFL', '1', 1);
      INSERT INTO ControParti VALUES ('01', '1', 'Bianchi'); INSERT INTO LinkerControParti VALUES ('01', 'CONFL', '1', 1);
      INSERT INTO GmailSetup (CodStudio, CalendarId, InseritaDa, GiorniPassato, GiorniFuturo, Udienze, DateEsame, ScadPer, ImpPers,
        Cancellerie, SigleDaSincronizzare, PraticaConflitti, ModificaVelvirexLex, UdienzeModificateRinvio, UdienzeEliminateEseguite,
        EliminateEseguite, Reminder) VALUES ('01', 'studio@example.com', 'AB', 30, 90, 1, 1, 1, 1, 1, 'AB', 'CONFL', 1, 1, 1, 1, 1)"; }
  sql -d Studio -Q "UPDATE GmailSetup SET Token='{\"access_token\":\"$CALENDAR_TOKEN\",\"token_type\":\"Bearer\",\"expires_in\":31536000,\"Issued\":\"$(date +%FT%T)\",\"IssuedUtc\":\"$(date -u +%FT%TZ)\"}'"
  key=/etc/mono/registry/LocalMachine/system/currentcontrolset/services/ixrilia
  mkdir -p $key
  # The password encrypted with DPAPI for the whole machine, as the dialog stores it.
  pw=$(csharp -r:System.Security -e 'print(Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(Environment.GetEnvironmentVariable("SA_PASSWORD")), null, System.Security.Cryptography.DataProtectionScope.LocalMachine)))')
  printf '<values>\n<value name="NomeServer" type="string">127.0.0.1,%s</value>\n<value name="PassWordDB" type="string">%s</value>\n<value name="Intervallo" type="string">%s</value>\n</values>\n' \
    $SQL_PORT "$pw" 300000 >$key/values.xml
  net stop IxriLia >/dev/null || true
  net start IxriLia && echo "IxriLia started (log: $run/eventlog, calendar: $GOOGLE_CALENDAR_BASE_URI)" ;;
stop) stop_all ;;
*) sed -n 2,8p "$0"; exit 2 ;;
esac
