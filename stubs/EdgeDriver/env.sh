# Stand-in for Microsoft Edge and msedgedriver (stubs/EdgeDriver): builds the stand-in driver, registers it as
# "Edge" in Mono's file registry (its FileVersion is Chromium's version) and puts it where WebDriverManager
# (<current dir>/Edge/<version>/X64/msedgedriver.exe; the current dir is here for start.sh, the tests' output
# folder under xunit) and Selenium (msedgedriver on PATH) look.
_sd="$PWD/stubs/EdgeDriver"
_ver=$(chromium --version 2>/dev/null | grep -oE '[0-9]+(\.[0-9]+){3}' | head -n 1 || true)
dotnet build "$_sd/MsEdgeDriver.vbproj" -nologo -v q -p:FileVersion="${_ver:-1.0.0.0}" -o "$_sd/bin/out" >/dev/null
_exe="$_sd/bin/out/msedgedriver.exe"
_fv=$(mono "$_exe" --register)
for _cd in "$PWD" "$PWD/tests/bin/Debug/net48"; do
    _dd="$_cd/Edge/$_fv/X64"
    mkdir -p "$_dd"
    ln -sf "$_exe" "$_dd/msedgedriver.exe"
    printf '#!/bin/sh\nexec mono "%s" "$@"\n' "$_exe" > "$_dd/msedgedriver"
    chmod +x "$_dd/msedgedriver"
done
export PATH="$PWD/Edge/$_fv/X64:$PATH"
export SE_BROWSER_PATH=/usr/bin/chromium
