#!/usr/bin/env bash
# Starts the stand-in for the Azure SQL database server (stubs/AzureSql, not SQL Server) on 127.0.0.1:1433.
# Run as root: it points azure-db.example at this machine and has the system trust a self-signed
# certificate for that name, so that SqlClient's Encrypt=True check passes as it is.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
crt=/usr/local/share/ca-certificates/azure-db.example.crt
key=/etc/ssl/private/azure-db.example.key
up() { (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; }

grep -q '[[:space:]]azure-db\.example$' /etc/hosts || echo '127.0.0.1 azure-db.example' >> /etc/hosts
if [ ! -f "$crt" ] || [ ! -f "$key" ]; then
  command -v openssl >/dev/null && command -v update-ca-certificates >/dev/null ||
    { apt-get update -qq && apt-get install -y -qq openssl ca-certificates >/dev/null; }
  mkdir -p "$(dirname "$crt")" "$(dirname "$key")"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=azure-db.example \
    -addext subjectAltName=DNS:azure-db.example -keyout "$key" -out "$crt" 2>/dev/null
  update-ca-certificates >/dev/null 2>&1
fi
if up; then echo "the stand-in already answers on 127.0.0.1:1433"; exit 0; fi

dotnet build "$here" -c Release -v q -nologo
nohup dotnet "$here/bin/Release/net10.0/AzureSql.dll" "$here/azure.db" "$here/../../src/schema.sql" "$crt" "$key" \
  > "$here/azure-sql.log" 2>&1 &
echo $! > "$here/azure-sql.pid"
for _ in $(seq 60); do up && { echo "the stand-in answers on 127.0.0.1:1433"; exit 0; }; sleep 1; done
echo "the stand-in did not start: see $here/azure-sql.log" >&2
exit 1
