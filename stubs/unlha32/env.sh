# Builds libunlha32.so (stand-in for unlha32.dll) when missing or older than its source and puts
# it beside the built program and tests, where Mono's DllImport("unlha32") looks for it.
unlha_dir="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
unlha_so="$unlha_dir/bin/libunlha32.so"
if [ ! -e "$unlha_so" ] || [ "$unlha_dir/unlha32.c" -nt "$unlha_so" ]; then
    mkdir -p "$unlha_dir/bin"
    gcc -shared -fPIC -O2 -Wall -o "$unlha_so" "$unlha_dir/unlha32.c" \
        -I/usr/include/liblhasa-1.0 -llhasa
fi
for d in src/bin/Debug/net48 tests/bin/Debug/net48; do
    if [ -d "$unlha_dir/../../$d" ]; then cp "$unlha_so" "$unlha_dir/../../$d/"; fi
done
# xunit runs shadow copies of the assemblies from a temp folder: there Mono finds it by name.
export LD_LIBRARY_PATH="$unlha_dir/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
