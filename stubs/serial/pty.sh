#!/usr/bin/env bash
# Stand-in for a serial device on a USB port (the GPS, or a serial TNC): a pseudo-terminal pair made with socat, its
# program end linked as a /dev/ttyUSB<n> name so that SerialPort.GetPortNames lists it. PinPoint opens it with the
# shim stubs/serial/ptyshim.c loaded (scripts/start.sh does both).
#   pty.sh DEVICE FILE [LOG]   writes the lines of FILE (but # lines) into the port at 1 s intervals, over and over
#                              (NMEA sentences for the GPS; TNC2 monitor lines for a text-mode TNC), and appends what
#                              the program writes to the port (TNC commands, packets to send) to LOG.
#   pty.sh DEVICE tcp:HOST:PORT  a serial KISS TNC: the port passes its bytes to and from the KISS TNC stand-in
#                              (stubs/KissTnc) at HOST:PORT, so it shares that stand-in's radio channel.
# It runs until killed; the link is made again whenever the program closes the port.
set -u
if [ "${1:-}" = "--feed" ]; then
    # The device end of the pair: stdin is what the program writes, stdout goes to the program.
    cat <&0 >> "$3" &
    while :; do
        while IFS= read -r line || [ -n "$line" ]; do
            [[ "$line" == \#* ]] && continue
            printf '%s\r\n' "${line%$'\r'}"
            sleep 1
        done < "$2"
    done
fi
device="$1" source="$2" log="${3:-/dev/null}"
case "$source" in
    tcp:*) other="$source" ;;
    *) [ -r "$source" ] || { echo "pty.sh: cannot read $source" >&2; exit 1; }
       other="EXEC:$0 --feed $source $log" ;;
esac
socat=
trap 'kill $socat 2>/dev/null; rm -f "$device"; exit 0' INT TERM
while :; do
    # socat ends when the program closes the port; the loop then makes a fresh pair under the same name.
    socat pty,raw,echo=0,mode=666,wait-slave,link="$device" "$other" &
    socat=$!
    wait $socat
    sleep 0.5
done
