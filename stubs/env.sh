#!/bin/bash
# Start environment for every program and for the tests: sets what Mono needs here, then runs the
# command given. Usage: stubs/env.sh <command> [args...]
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export MONO_IOMAP=all
export LANG=en_US.UTF-8
# The forms' "Microsoft Sans Serif" is drawn with Liberation Sans (stubs/fonts.conf).
export FONTCONFIG_FILE="$here/fonts.conf"

# Win32 entry-point stand-in (stubs/win32/win32.c), built when missing or older than its source;
# each name is written to a temporary file first, as several runs may start at once.
lib="$here/win32/bin"
if [ ! -f "$lib/libIPHLPAPI.DLL.so" ] || [ "$here/win32/win32.c" -nt "$lib/libIPHLPAPI.DLL.so" ]; then
    mkdir -p "$lib"
    tmp="$lib/.build.$$.so"
    gcc -shared -fPIC -O2 -o "$tmp" "$here/win32/win32.c" -ldl -lpthread || exit 1
    for name in libkernel32.so libKernel32.so libuser32.so libIPHLPAPI.DLL.so; do
        cp "$tmp" "$lib/.$name.$$" && mv -f "$lib/.$name.$$" "$lib/$name"
    done
    rm -f "$tmp"
fi
export LD_LIBRARY_PATH="$lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"

# Stand-in programs (xdg-open; vbnc) come first on PATH.
export PATH="$here/bin:$PATH"

# Stand-in servers (stubs/StubServers) on 127.0.0.1: HTTP on $STUB_HTTP_PORT, which the programs
# reach as their proxy, serving stubs/www/<host>/<path>; SMTP on port 25, storing each message in
# $SMTP_STUB_DIR. Built when missing or older than their source, started when not listening yet
# (unless STUB_SERVERS=off); they keep running for later starts (pid in /tmp/castester-stub-servers.pid).
export STUB_HTTP_PORT=${STUB_HTTP_PORT:-18080}
export SMTP_STUB_DIR=${SMTP_STUB_DIR:-/tmp/smtp-stub}
export http_proxy=http://127.0.0.1:$STUB_HTTP_PORT
export no_proxy=localhost,127.0.0.1
listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
if [ "${STUB_SERVERS:-on}" != off ] && ! { listening "$STUB_HTTP_PORT" && listening 25; }; then
    (
        flock 9
        if ! { listening "$STUB_HTTP_PORT" && listening 25; }; then
            exe="$here/StubServers/bin/Debug/StubServers.exe"
            if [ ! -f "$exe" ] || [ -n "$(find "$here/StubServers" -maxdepth 1 -newer "$exe" -name '*.vb*')" ]; then
                # built (and restored) without the stand-in proxy, which NuGet would take too
                env -u http_proxy -u no_proxy dotnet build "$here/StubServers/StubServers.vbproj" -nologo -v q -nodeReuse:false >&2 || exit 1
            fi
            setsid nohup mono "$exe" "$STUB_HTTP_PORT" 25 "$here/www" "$SMTP_STUB_DIR" \
                >/tmp/castester-stub-servers.log 2>&1 </dev/null &
            echo $! >/tmp/castester-stub-servers.pid
            for i in $(seq 50); do listening "$STUB_HTTP_PORT" && listening 25 && break; sleep 0.2; done
        fi
    ) 9>/tmp/castester-stub-servers.lock || exit 1
fi
exec "$@"
