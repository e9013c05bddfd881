#!/usr/bin/env bash
# Starts gecko.DbBatch under mono-service against the SQL Server stand-in (stubs/SqlServer):
# the gecko database is made by the library's own code (Data.Db.DbTableCreate), the outside
# system's database (NEST or GemoWin) from its stubs script with sample data, and the service's
# pTime is set so that its run begins on the first 2-minute tick.
#   bash start.sh [NEST|GEMOWIN]    start;  bash start.sh stop    stop
# Event-log entries land as files in $GECKO_RUN/eventlog/Application (default /tmp/gecko-run).
set -euo pipefail
cd "$(dirname "$0")"
export LANG=de_CH.UTF-8 MONO_IOMAP=all
RUN=${GECKO_RUN:-/tmp/gecko-run}; PORT=${GECKO_SQL_PORT:-14333}
if [ "${1:-}" = stop ]; then
  kill "$(cat "$RUN/dbbatch.lock")" "$(cat "$RUN/standin.pid")" 2>/dev/null || true; exit 0
fi
APP=${1:-NEST}
dotnet build gecko.slnx -c Release -v q -nologo -clp:NoSummary
rm -rf "$RUN"; mkdir -p "$RUN/data" "$RUN/eventlog"
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll "$PORT" "$RUN/data" > "$RUN/standin.log" 2>&1 &
echo $! > "$RUN/standin.pid"
for i in $(seq 1 50); do (echo > /dev/tcp/127.0.0.1/$PORT) 2>/dev/null && break; sleep 0.2; done
CS="Provider=SQLOLEDB;Data Source=127.0.0.1,$PORT;User ID=sa;Password=x;Initial Catalog"
if [ "$APP" = GEMOWIN ]; then EXT=gemowin KEY=pConnectExtData SCRIPT=stubs/GemoWin; else EXT=nest KEY=pConnectNEST SCRIPT=stubs/Nest; fi
cat > "$RUN/gecko.config.xml" <<XML
<gecko>
  <SYSTEM><id>pConnect</id><value>$CS=gecko</value></SYSTEM>
  <BAKO><id>$KEY</id><value>$CS=$EXT</value></BAKO>
</gecko>
XML
BIN=001_geckoDbBatch/src/bin/Release/net48
csharp -r:$BIN/gecko.lib.dll -r:$BIN/gecko.runtime.dll -r:System.Data.dll -e "
var cs = \"$CS=gecko\";
foreach (var t in new[] {\"Mandant\", \"Adresse\", \"AdrKontakt\", \"Parzelle\", \"Besitzer\", \"ParzRechte\", \"MyInternCode\", \"v_land\", \"v_gemeinde\", \"Import\", \"PenAdr\", \"PendenzAdr\"})
  gecko.Lib.Data.Db.DbTableCreate(t, cs);
foreach (var m in new[] {\"PEKO\", \"BAKO\"}) gecko.Lib.Data.Db.DbsExecuteNoneQuery(\"INSERT INTO Mandant (ID, MODUL) VALUES ('SYSTEM', '\" + m + \"')\", cs);
var c = new System.Data.SqlClient.SqlConnection(\"Data Source=127.0.0.1,$PORT;User ID=sa;Password=x;Initial Catalog=$EXT\");
c.Open();
var sql = System.IO.File.ReadAllText(\"$SCRIPT/$(basename $SCRIPT).sql\") + \"\nGO\n\" + System.IO.File.ReadAllText(\"$SCRIPT/Sample.sql\");
foreach (var b in System.Text.RegularExpressions.Regex.Split(sql, @\"^GO\s*$\", System.Text.RegularExpressions.RegexOptions.Multiline))
  if (b.Trim().Length > 0) new System.Data.SqlClient.SqlCommand(b, c).ExecuteNonQuery();
"
rm -rf "$RUN/bin"; cp -r $BIN "$RUN/bin"
sed -i -e "s|key=\"pAppID\" value=\"[^\"]*\"|key=\"pAppID\" value=\"$APP\"|" \
  -e "s|key=\"pTime\" value=\"[^\"]*\"|key=\"pTime\" value=\"$(date +%H:%M)\"|" \
  -e "s|key=\"pConfigFile_1\" value=\"[^\"]*\"|key=\"pConfigFile_1\" value=\"$RUN/gecko.config.xml\"|" "$RUN/bin/gecko.DbBatch.exe.config"
MONO_EVENTLOG_TYPE=local:$RUN/eventlog mono-service -l:"$RUN/dbbatch.lock" -d:"$RUN/bin" gecko.DbBatch.exe
echo "gecko.DbBatch started ($APP); its run begins within 2 minutes. Event log: $RUN/eventlog/Application"
