# Sourced by the other scripts: starts what the programs need on this machine and stops it on exit.
#   suite_display         an X display (Xvfb on a free number) unless DISPLAY is already set
#   suite_sound           a null ALSA device, so that Mono's system sounds end
#   suite_ntlm            NTLM_USER_FILE for Integrated Security through GSSAPI (gss-ntlmssp)
#   suite_sql DATA [ARGS] the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433 / udp 1434
#   suite_messaging DATA  the WhatsApp Web and SMS gateway stand-ins on 127.0.0.1:7078 / 7079
#   suite_printer         a CUPS queue Receipt58 that prints to PDF (cups-pdf), for the 58 mm permit tickets
#   suite_loopback        the fixed addresses 003 names (192.168.100.116, 203.0.113.10) on this machine's loopback
suite_root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
suite_pids=()

suite_stop() {
    for pid in "${suite_pids[@]}"; do kill "$pid" 2>/dev/null; done
    wait 2>/dev/null
}
trap suite_stop EXIT

suite_wait_port() {  # host port seconds
    for _ in $(seq 1 $(( $3 * 10 ))); do
        (exec 3<>"/dev/tcp/$1/$2") 2>/dev/null && return 0
        sleep 0.1
    done
    echo "nothing answers on $1:$2" >&2
    return 1
}

suite_display() {
    if [ -z "${DISPLAY:-}" ]; then
        # Xvfb takes the first free display number itself (runs started together get different ones)
        # and writes it once it accepts connections.
        local number; number=$(mktemp)
        Xvfb -displayfd 3 -screen 0 1600x1000x24 -nolisten tcp 3>"$number" >/dev/null 2>&1 &
        suite_pids+=($!)
        for _ in $(seq 1 100); do [ -s "$number" ] && break; sleep 0.1; done
        export DISPLAY=":$(tr -d '[:space:]' < "$number")"
        rm -f "$number"
    fi
}

suite_sound() {
    # No sound card here: ALSA's default device becomes a null sink. Without it every
    # SystemSounds.*.Play (the exit gate beeps) leaves a Mono thread spinning for the whole run.
    if [ -z "${ALSA_CONFIG_PATH:-}" ]; then
        export ALSA_CONFIG_PATH=/tmp/suite-alsa.conf
        echo 'pcm.!default { type null }' > "$ALSA_CONFIG_PATH"
    fi
}

suite_ntlm() {
    if [ -z "${NTLM_USER_FILE:-}" ]; then
        export NTLM_USER_FILE=/tmp/suite-ntlm-user
        echo 'LOCAL:tester:secret' > "$NTLM_USER_FILE"
    fi
}

suite_sql() {  # data folder, then more stand-in options (e.g. --script Db=file.sql)
    local data=$1; shift
    dotnet "$suite_root/stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll" --data "$data" "$@" &
    suite_pids+=($!)
    suite_wait_port 127.0.0.1 1433 60
}

suite_messaging() {  # data folder: the WhatsApp Web (7078) and SMS gateway (7079) stand-ins
    dotnet "$suite_root/stubs/WhatsAppWeb/bin/Release/net10.0/WhatsAppWebStandIn.dll" --data "$1/whatsapp" &
    suite_pids+=($!)
    dotnet "$suite_root/stubs/SmsGateway/bin/Release/net10.0/SmsGatewayStandIn.dll" --data "$1/sms" &
    suite_pids+=($!)
    suite_wait_port 127.0.0.1 7078 30 && suite_wait_port 127.0.0.1 7079 30
}

suite_printer() {
    pgrep -x cupsd >/dev/null || cupsd
    for _ in $(seq 1 50); do lpstat -r >/dev/null 2>&1 && break; sleep 0.1; done
    lpstat -p Receipt58 >/dev/null 2>&1 ||
        lpadmin -p Receipt58 -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd
}

suite_loopback() {
    # 003 calls http://192.168.100.116:5218 (message statistics) and http://203.0.113.10:5218: with both addresses
    # on lo (added once, as root) those calls stay on this machine and fail closed.
    local address
    for address in 192.168.100.116 203.0.113.10; do
        [[ $(ip -o addr show dev lo) == *" $address/32 "* ]] || ip addr add "$address/32" dev lo ||
            { echo "can't put $address on lo (needs root)" >&2; return 1; }
    done
}
