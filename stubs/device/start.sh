#!/bin/bash
# Builds the device stand-in, makes its self-signed certificate for 127.0.0.1 once, trusts it for
# Mono, and runs it. Arguments go to the stand-in (default --urls https://127.0.0.1:443).
set -e
here=$(cd "$(dirname "$0")" && pwd)
cert=$here/out/cert
if [ ! -f "$cert/cert.pem" ]; then
  mkdir -p "$cert"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1/O=device stand-in $(date +%s%N)" \
    -addext subjectAltName=IP:127.0.0.1 -keyout "$cert/key.pem" -out "$cert/cert.pem" 2>/dev/null
  cert-sync --quiet --user "$cert/cert.pem" > /dev/null
fi
dotnet build "$here/Device.csproj" -o "$here/out" -v q -nologo > /dev/null
exec dotnet "$here/out/Device.dll" --urls https://127.0.0.1:443 \
  --Kestrel:Certificates:Default:Path="$cert/cert.pem" --Kestrel:Certificates:Default:KeyPath="$cert/key.pem" "$@"
