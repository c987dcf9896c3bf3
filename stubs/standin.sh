# Sourced by test.sh and example.sh: builds the licence server stand-in, makes its certificate
# where it is missing (a subject of its own, so that cert-sync adds it beside an older one) and
# trusts it where Mono does not yet, starts it on 127.0.0.1:$STANDIN_PORT and stops it when the
# calling script exits.
STANDIN_PORT=${STANDIN_PORT:-18080}
stubs=$(dirname "${BASH_SOURCE[0]}")
dotnet build -v q --nologo "$stubs/LicenseServerStub.vbproj" >/dev/null
if [ ! -f "$stubs/cert/license-server.pfx" ]; then
  mkdir -p "$stubs/cert"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=license-server.example/OU=stand-in $(date +%s%N)" \
    -addext subjectAltName=DNS:license-server.example -keyout "$stubs/cert/key.pem" -out "$stubs/cert/cert.pem" 2>/dev/null
  openssl pkcs12 -export -in "$stubs/cert/cert.pem" -inkey "$stubs/cert/key.pem" -out "$stubs/cert/license-server.pfx" \
    -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
cert-sync --user "$stubs/cert/cert.pem" >/dev/null
mono "$stubs/bin/Debug/net48/LicenseServerStub.exe" "$STANDIN_PORT" "$stubs/cert/license-server.pfx" &
standin_pid=$!
trap 'kill $standin_pid' EXIT
for _ in $(seq 50); do (: >"/dev/tcp/127.0.0.1/$STANDIN_PORT") 2>/dev/null && break; sleep 0.2; done
