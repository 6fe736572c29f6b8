#!/usr/bin/env bash
# Builds and starts the site and the AuthAnvil stand-in, or with "test" runs the tests on them; stops them on exit
set -e
cd "$(dirname "$0")"
mkdir -p .run src/App_Data/Mail
dotnet build src/App.vbproj
dotnet build stubs/AuthAnvil/AuthAnvil.vbproj
# cert-sync drops a new certificate whose subject is an old one's: each gets its own
openssl req -x509 -newkey rsa:2048 -nodes -subj "/CN=localhost/O=$(date +%s%N)" -addext subjectAltName=DNS:localhost -keyout .run/key.pem -out .run/cert.pem
cert-sync --quiet --user .run/cert.pem
trap 'kill $pids' EXIT
fastcgi-mono-server4 /applications=/:$PWD/src/ /socket=tcp:127.0.0.1:9000 > .run/site.log 2>&1 & pids=$!
fastcgi-mono-server4 /applications=/:$PWD/stubs/AuthAnvil/ /socket=tcp:127.0.0.1:9001 > .run/authanvil.log 2>&1 & pids="$pids $!"
nginx -p .run -c $PWD/nginx.conf & pids="$pids $!"
timeout 300 bash -c 'until curl -sfk https://localhost:8443/TokenValidator.asmx && curl -sf http://localhost:8080/logins/forms/login.aspx; do sleep 1; done' > /dev/null
if [ "$1" = test ]; then
    dotnet test tests
else
    echo "Open http://localhost:8080/logins/forms/authanvil.aspx: user jsmith, password Passw0rd!, passcode 1234567890"
    wait
fi
