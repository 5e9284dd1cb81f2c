#!/bin/sh
# Stands in for the cloud service / sign-in service: starts the stand-in (Program.cs) on
# local.service.example, ports 443 (sign-in) and 4443 (API), as TELDETO_CLOUD_HOST=local expects.
# Makes a self-signed certificate for that name if the certificate folder has none, maps the name
# to 127.0.0.1 in /etc/hosts if it is not there, then runs the stand-in in the foreground.
#
# Usage: start.sh <user name> <storage folder> [certificate folder] [more stand-in arguments]
# The program trusts the certificate through SSL_CERT_FILE=<certificate folder>/trust.pem.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
user=${1:?usage: start.sh <user name> <storage folder> [certificate folder]}
storage=${2:?usage: start.sh <user name> <storage folder> [certificate folder]}
certs=${3:-/tmp/cloud-service-certs}
[ $# -ge 3 ] && shift 3 || shift $#
host=local.service.example

mkdir -p "$certs"
if [ ! -s "$certs/cert.pem" ] || [ ! -s "$certs/key.pem" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 825 -subj "/CN=$host" \
        -addext "subjectAltName=DNS:$host" -addext "extendedKeyUsage=serverAuth" \
        -keyout "$certs/key.pem" -out "$certs/cert.pem" 2>/dev/null
    chmod 600 "$certs/key.pem"
fi
# The system's roots plus this certificate, so SSL_CERT_FILE keeps other hosts trusted too.
cat /etc/ssl/certs/ca-certificates.crt "$certs/cert.pem" > "$certs/trust.pem" 2>/dev/null \
    || cp "$certs/cert.pem" "$certs/trust.pem"

grep -Eq "^[[:space:]]*127\.0\.0\.1[[:space:]].*\b$host\b" /etc/hosts \
    || echo "127.0.0.1 $host" >> /etc/hosts

echo "Trust it with: SSL_CERT_FILE=$certs/trust.pem TELDETO_CLOUD_HOST=local"
exec dotnet run --project "$here/CloudService.csproj" -- \
    --user "$user" --storage "$storage" --certs "$certs" "$@"
