# Sourced by the README's start and test commands: builds the stand-ins in stubs/out where
# they are missing and points the service's Windows parts at them.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
out=$stubs/out
if [ ! -e "$out/libkernel32.so" ]; then
    mkdir -p "$out/windows" "$out/registry" "$out/eventlog"
    gcc -shared -fPIC -o "$out/libkernel32.so" "$stubs/kernel32.c"
    gcc -o "$out/MikroBill.exe" "$stubs/waiter.c"
    cp "$out/MikroBill.exe" "$out/windows/MikroBill_core.exe"
    cp "$out/MikroBill.exe" "$out/windows/MikroBill_core_dbg.exe"
    ln -sfn windows "$out/windows\\"
fi
export windir=$out/windows MONO_IOMAP=all LD_PRELOAD=$out/libkernel32.so
export MONO_REGISTRY_PATH=$out/registry MONO_EVENTLOG_TYPE=local:$out/eventlog
