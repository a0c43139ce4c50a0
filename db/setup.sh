#!/usr/bin/env bash
# Prepares the database for a run or CI (as root, on Debian with postgresql installed): starts
# PostgreSQL, creates the role and the database "enterprise" anew, loads db/schema.sql, and
# writes the settings that RegistryFunctions reads (LocalMachine\Software\dorrador\3.0\Options)
# into Mono's registry store, pointing at PostgreSQL on 127.0.0.1 through the SQL Server
# stand-in ("pgsql:" in the server name) and naming the web start's address as the web root
# (WebRootName, web/start.sh hands on its port; WebRootNameSSL, the root of links asked for by SSL,
# names the same plain address, since the web start serves no TLS), and prepares the database's document folders as an
# installation does. Safe to run again: it starts from a clean state.
set -euo pipefail
cd "$(dirname "$0")"
name=enterprise   # database, role and password

ver=$(ls /usr/lib/postgresql | sort -V | tail -1)
pg_lsclusters -h | grep -q "^$ver main " || pg_createcluster "$ver" main >/dev/null
pg_lsclusters -h | grep -q "^$ver main .* online" || pg_ctlcluster "$ver" main start
for _ in $(seq 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done

as_postgres() { PGOPTIONS='-c client_min_messages=warning' runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -c "$1"; }
as_postgres "DROP DATABASE IF EXISTS $name WITH (FORCE)"
as_postgres "DROP DATABASE IF EXISTS wfuserdocuments_$name WITH (FORCE)"
as_postgres "DROP ROLE IF EXISTS $name"
as_postgres "CREATE ROLE $name LOGIN PASSWORD '$name'"
as_postgres "CREATE DATABASE $name OWNER $name"
# The documents database that DocStorage (009) looks for; the binaries stay in $name (schema.sql).
as_postgres "CREATE DATABASE wfuserdocuments_$name OWNER $name"
PGPASSWORD=$name psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U $name -d $name -f schema.sql >/dev/null
# SQL Server hands column names back as declared, PostgreSQL in lower case: the stand-in reads the
# spelling of each name from tsDeclaredNames (the commonest mixed-case spelling in schema.sql).
{ echo "CREATE TABLE tsDeclaredNames (Name varchar(128) PRIMARY KEY); COPY tsDeclaredNames FROM STDIN;"
  grep -oE '[A-Za-z_][A-Za-z0-9_]*' schema.sql | grep '[a-z]' | grep '[A-Z]' | sort | uniq -c | sort -k1,1nr -k2 |
    awk '!seen[tolower($2)]++ {print $2}'
  echo '\.'; } | PGPASSWORD=$name psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U $name -d $name >/dev/null

# The program keeps SysUser and SysPwd in its own encoding (StringFunctions.gsEncryptString:
# each character's code plus 255, followed by "O").
encode() { local s=$1 i; for ((i = 0; i < ${#s}; i++)); do printf '%dO' $(($(printf '%d' "'${s:i:1}") + 255)); done; }
reg="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/dorrador/3.0/options"
mkdir -p "$reg"
cat > "$reg/values.xml" <<EOF
<values>
<value name="SysDBServer" type="string">pgsql:127.0.0.1</value>
<value name="SysDBName" type="string">$name</value>
<value name="GlobalDBServer" type="string">pgsql:127.0.0.1</value>
<value name="GlobalDBName" type="string">$name</value>
<value name="SysUser" type="string">$(encode $name)</value>
<value name="SysPwd" type="string">$(encode $name)</value>
<value name="MaxPoolSize" type="int">50</value>
<value name="WebRootName" type="string">${WEB_ROOT_NAME:-127.0.0.1:8080}</value>
<value name="WebRootNameSSL" type="string">http://${WEB_ROOT_NAME:-127.0.0.1:8080}</value>
</values>
EOF
# The database's document folders, named after its encoded name (sCurrentDatabase(True)): under
# the web application's DocPath (web/Web.config) and under CustomUpload of its web root.
docpath=$(sed -n 's/.*key="DocPath" value="\([^"]*\)".*/\1/p' ../web/Web.config)
mkdir -p "${docpath:?DocPath missing in web/Web.config}/$(encode $name)" "../web/CustomUpload/$(encode $name)"
echo "db/setup.sh: PostgreSQL $ver on 127.0.0.1, database '$name' loaded, settings in $reg"
