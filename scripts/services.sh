# Sourced by the other scripts: starts what the programs need on this machine and stops it on exit.
#   suite_display         an X display (Xvfb :99) unless DISPLAY is already set
#   suite_ntlm            NTLM_USER_FILE for Integrated Security through GSSAPI (gss-ntlmssp)
#   suite_sql DATA [ARGS] the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433 / udp 1434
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
        local n=99
        while [ -e "/tmp/.X$n-lock" ]; do n=$((n + 1)); done
        Xvfb ":$n" -screen 0 1600x1000x24 -nolisten tcp >/dev/null 2>&1 &
        suite_pids+=($!)
        export DISPLAY=":$n"
        for _ in $(seq 1 50); do [ -e "/tmp/.X11-unix/X$n" ] && break; sleep 0.1; done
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
