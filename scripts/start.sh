#!/usr/bin/env bash
# The one start command (README, "Start the program"): builds PinPoint and the stand-ins for the hosts and devices it
# talks to, starts the stand-ins on loopback, then starts PinPoint under Mono on Xvfb (or on $DISPLAY when set) and
# stops the stand-ins when PinPoint exits. Logs go to run/. Arguments are passed on to PinPoint.
#   APRS-IS server   stubs/AprsIsServer   127.0.0.1:14580                 run/aprsis.log
#   KISS TNC         stubs/KissTnc        127.0.0.1:8001                  run/kisstnc.log
#   GPS              stubs/serial/pty.sh  /dev/ttyUSB90 (NMEA, 1 line/s)  run/gps-port.log (what PinPoint writes)
#   serial KISS TNC  stubs/serial/pty.sh  /dev/ttyUSB91, on the KISS TNC's channel
#   browser          stubs/xdg-open       first on PATH                   run/urls.log
set -euo pipefail
cd "$(dirname "$0")/.."
repo=$PWD
run=$repo/run
mkdir -p "$run"

echo "start.sh: building"
dotnet build src -v q -nologo
dotnet build stubs/AprsIsServer -v q -nologo
dotnet build stubs/KissTnc -v q -nologo
# The shim lets Mono's SerialPort open the pseudo-terminals and hands the URLs PinPoint opens to xdg-open.
gcc -shared -fPIC -O2 -o "$run/ptyshim.so" stubs/serial/ptyshim.c -ldl

pids=()
stop_stand_ins() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
    wait 2>/dev/null || true
}
trap stop_stand_ins EXIT

mono stubs/AprsIsServer/bin/Debug/net48/AprsIsServer.exe --port 14580 --feed stubs/samples/aprsis.txt \
    < /dev/null > "$run/aprsis.log" 2>&1 &
pids+=($!)
mono stubs/KissTnc/bin/Debug/net48/KissTnc.exe --port 8001 --feed stubs/samples/kiss.txt \
    < /dev/null > "$run/kisstnc.log" 2>&1 &
pids+=($!)

gps_device=/dev/ttyUSB90
tnc_device=/dev/ttyUSB91
if [ -w /dev ]; then
    stubs/serial/pty.sh "$gps_device" stubs/samples/gps.nmea run/gps-port.log < /dev/null >> "$run/serial.err" 2>&1 &
    pids+=($!)
    stubs/serial/pty.sh "$tnc_device" tcp:127.0.0.1:8001 < /dev/null >> "$run/serial.err" 2>&1 &
    pids+=($!)
else
    echo "start.sh: /dev is not writable, so the GPS ($gps_device) and serial TNC ($tnc_device) stand-ins are not started" >&2
fi

# ---- Web stand-in (stubs/WebStandIn): an HTTP proxy on 127.0.0.1 that answers the program's fixed http(s) URLs from
# stubs/WebStandIn/data. The test CA (made once, kept in run/webcerts) is trusted for this HOME with cert-sync; the
# site certificate naming the hosts of stubs/WebStandIn/hosts.cnf is made anew at each start.
if [ -d stubs/WebStandIn ]; then
    web_port=8888
    certs=$run/webcerts
    mkdir -p "$certs"
    if ! openssl x509 -checkend 86400 -noout -in "$certs/ca.crt" >/dev/null 2>&1; then
        openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=PinPoint stand-in test CA" \
            -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign \
            -keyout "$certs/ca.key" -out "$certs/ca.crt" 2>> "$run/webcerts.log"
    fi
    openssl req -newkey rsa:2048 -nodes -subj "/CN=PinPoint web stand-in" -keyout "$certs/site.key" -out "$certs/site.csr" 2>> "$run/webcerts.log"
    openssl x509 -req -in "$certs/site.csr" -CA "$certs/ca.crt" -CAkey "$certs/ca.key" -CAcreateserial -days 30 -sha256 \
        -extfile stubs/WebStandIn/hosts.cnf -extensions site -out "$certs/site.crt" 2>> "$run/webcerts.log"
    openssl pkcs12 -export -inkey "$certs/site.key" -in "$certs/site.crt" -passout pass: \
        -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out "$certs/site.p12"
    cert-sync --user "$certs/ca.crt" >> "$run/webcerts.log"
    dotnet build stubs/WebStandIn -v q -nologo
    mono stubs/WebStandIn/bin/Debug/net48/WebStandIn.exe --port "$web_port" --cert "$certs/site.p12" < /dev/null > "$run/web.log" 2>&1 &
    pids+=($!)
    export https_proxy=http://127.0.0.1:$web_port http_proxy=http://127.0.0.1:$web_port no_proxy=127.0.0.1,localhost
fi
# ---- end of the web stand-in

# Waits (up to 10 s) until the TCP stand-ins listen.
for log in "$run/aprsis.log" "$run/kisstnc.log" "$run/web.log"; do
    for _ in $(seq 50); do grep -q "listening on" "$log" 2>/dev/null && break; sleep 0.2; done
    grep -q "listening on" "$log" || echo "start.sh: a stand-in did not start, see $log" >&2
done

export PATH="$repo/stubs:$PATH" PINPOINT_URL_LOG="$run/urls.log" MONO_IOMAP=all
pinpoint=(env LD_PRELOAD="$run/ptyshim.so" mono src/bin/Debug/net48/PinPoint.exe "$@")
echo "start.sh: starting PinPoint; stand-in logs in run/"
if [ -n "${DISPLAY:-}" ]; then
    "${pinpoint[@]}"
else
    xvfb-run -a "${pinpoint[@]}"
fi
