#!/bin/sh
# Stands in for the cloud service / sign-in service: starts the stand-in (Program.cs) on
# local.service.example, ports 443 (sign-in) and 4443 (API), and the client library's API
# (ClientApi.cs) on local.service-host.example port 443, as TELDETO_CLOUD_HOST=local expects.
# Makes a self-signed certificate for both names if the certificate folder has none for them, maps
# the names to 127.0.0.1 in /etc/hosts if they are not there, then runs the stand-in in the foreground.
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
api_host=local.service-host.example

mkdir -p "$certs"
if [ ! -s "$certs/key.pem" ] || ! openssl x509 -in "$certs/cert.pem" -noout -ext subjectAltName 2>/dev/null | grep -q "DNS:$api_host"; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 825 -subj "/CN=$host" \
        -addext "subjectAltName=DNS:$host,DNS:$api_host" -addext "extendedKeyUsage=serverAuth" \
        -keyout "$certs/key.pem" -out "$certs/cert.pem" 2>/dev/null
    chmod 600 "$certs/key.pem"
fi
# The system's roots plus this certificate, so SSL_CERT_FILE keeps other hosts trusted too.
cat /etc/ssl/certs/ca-certificates.crt "$certs/cert.pem" > "$certs/trust.pem" 2>/dev/null \
    || cp "$certs/cert.pem" "$certs/trust.pem"

for name in $host $api_host; do
    grep -Eq "^[[:space:]]*127\.0\.0\.1([[:space:]].*)?[[:space:]]$name([[:space:]]|\$)" /etc/hosts \
        || echo "127.0.0.1 $name" >> /etc/hosts
done

echo "Trust it with: SSL_CERT_FILE=$certs/trust.pem TELDETO_CLOUD_HOST=local"
exec dotnet run --project "$here/CloudService.csproj" -- \
    --user "$user" --storage "$storage" --certs "$certs" "$@"
