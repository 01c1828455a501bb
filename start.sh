#!/bin/bash
# Starts one program of this repository on Mono with what it needs from stubs/.
# Usage: ./start.sh belnebex | wizard | webguide | collection OPERATION [ARGS...] | setup [--uninstall] | webstandin
# Build first: dotnet build BelneBex.sln  (or bash .ci/run, which builds and tests)
ROOT="$(cd "$(dirname "$0")" && pwd)"
INSTALL="$ROOT/out/BelneBex"
export MONO_IOMAP=all
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$ROOT/out/registry}"
export WEBSTANDIN_PORT="${WEBSTANDIN_PORT:-8089}"
export http_proxy="http://127.0.0.1:$WEBSTANDIN_PORT"
export no_proxy="localhost"
# the Windows tools the programs start (browser, net) and the culture of a European PC (providers give dd/MM/yyyy dates)
export PATH="$ROOT/stubs/WindowsTools:$PATH" NET_SHARES="$ROOT/out/net-shares" EXPLORER_LOG="$ROOT/out/explorer.log"
export HOST_SETUP_LOG="$ROOT/out/host-setup.log"
export LANG=en_GB.UTF-8

webstandin() {
    # the local stand-in for the web sites the code reads
    if ! (exec 3<>/dev/tcp/127.0.0.1/$WEBSTANDIN_PORT) 2>/dev/null; then
        (cd "$ROOT/stubs/WebStandIn" && exec nohup mono bin/WebStandIn.exe "$WEBSTANDIN_PORT" > "$ROOT/out/webstandin.log" 2>&1 &)
        for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$WEBSTANDIN_PORT) 2>/dev/null && break; sleep 0.2; done
    fi
}

setup() {
    # the Windows Installer's part: database, registry, then the project's Installer class
    mono "$ROOT/002_belnebexdeployment/src/SetupHost/bin/SetupHost.exe" "$INSTALL/" "$@"
    # the installer removes an old belnebex.exe.config (after importing its settings): lay the program's own again
    cp "$ROOT/006_BelneBex/src/app.config" "$INSTALL/belnebex.exe.config"
}

mediacenter() {
    # the Media Center PC's own registry key: where it records TV (Mono keeps the registry in files); the wizard
    # shares that folder, the web guide's recorder records into it
    local key="$MONO_REGISTRY_PATH/LocalMachine/software/microsoft/windows/currentversion/media center/service/recording"
    if [ ! -f "$key/values.xml" ]; then
        mkdir -p "$key" "$ROOT/out/Recorded TV"
        printf '<values>\n<value name="RecordPath"\ntype="string">%s</value>\n</values>\n' "$ROOT/out/Recorded TV" > "$key/values.xml"
    fi
}

aspnetregiis() {
    # ASP.NET 1.1's aspnet_regiis.exe as the wizard starts it ("\Windows\Microsoft.NET\Framework\v1.1.4322\aspnet_regiis.exe"):
    # Mono's Shell finds that name as written in the working folder (the wizard's: out/), then runs /Windows/... (outside
    # the repository)
    local stub="$ROOT/stubs/WindowsTools/aspnet_regiis.exe" dir=/Windows/Microsoft.NET/Framework/v1.1.4322
    mkdir -p "$dir" && ln -sf "$stub" "$dir/" && ln -sf "$stub" "$ROOT/out/"'\Windows\Microsoft.NET\Framework\v1.1.4322\aspnet_regiis.exe'
}

mkdir -p "$ROOT/out"
cmd="$1"; shift
case "$cmd" in
    belnebex)
        webstandin
        [ -f "$INSTALL/belnebex.mdb" ] || setup
        cd "$INSTALL" && exec mono belnebex.exe "$@" ;;
    collection)
        webstandin
        [ -f "$INSTALL/belnebex.mdb" ] || setup
        cd "$INSTALL" && exec mono CollectionHost.exe "$@" ;;
    setup)
        setup "$@" ;;
    wizard)
        mediacenter
        webstandin
        aspnetregiis
        # one wizard at a time, as its named mutex means (on Mono a named mutex is seen by its own process only)
        cd "$ROOT/out" && exec flock -n -o "$ROOT/out/wizard.lock" mono "$ROOT/010_webguide3/src/bin/MCEWizard.exe" "$@" ;;
    webguide)
        webstandin
        mediacenter
        exec bash "$ROOT/010_webguide3/serve.sh" "$@" ;;
    webstandin)
        webstandin ;;
    *)
        echo "usage: $0 belnebex|wizard|webguide|collection OP [ARGS]|setup [--uninstall]|webstandin"; exit 2 ;;
esac
