# Sourced by start.sh and test.sh: installs what is missing, points the servers' names at this machine,
# makes and trusts the stand-ins' certificate, builds, and starts the stand-ins (stopped on exit).
set -e
cd "$(dirname "$0")"
dpkg -s mono-complete nginx mono-fastcgi-server4 ca-certificates-mono >/dev/null 2>&1 || {
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete nginx mono-fastcgi-server4 ca-certificates-mono >/dev/null
}
grep -q ' db.example' /etc/hosts || echo '127.0.0.1 db.example sms.example smtp.hostinger.com' >> /etc/hosts
mkdir -p stubs/data
if [ ! -f stubs/data/cert.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=sms.example -keyout stubs/data/key.pem \
    -addext subjectAltName=DNS:sms.example,DNS:smtp.hostinger.com -out stubs/data/cert.pem 2>/dev/null
  openssl pkcs12 -export -passout pass: -inkey stubs/data/key.pem -in stubs/data/cert.pem -out stubs/data/cert.pfx
fi
trusted=/usr/local/share/ca-certificates/wsgt3ch-stubs.crt
if ! cmp -s stubs/data/cert.pem $trusted; then # Mono keeps an older certificate of the same name unless it is removed first
  rm -f $trusted; update-ca-certificates >/dev/null 2>&1
  cp stubs/data/cert.pem $trusted; update-ca-certificates >/dev/null 2>&1
fi
dotnet build -v q src && dotnet build -v q stubs
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap exit INT TERM
OPENSSL_CONF=$PWD/stubs/openssl.cnf dotnet stubs/bin/Debug/net10.0/Stubs.dll & pids+=($!)
for port in 1433 443 587; do
  until (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; do kill -0 "${pids[0]}"; sleep 1; done
done
