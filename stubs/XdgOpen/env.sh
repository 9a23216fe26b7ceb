# Stand-in for the desktop's default browser: builds the xdg-open recorder and puts it first on
# PATH, and preloads libshellexec.so so that Process.Start(url) under Mono hands the address to it.
# Each address is appended as a line to $XDG_OPEN_LOG (default: xdg-open.log in the temp folder).
dotnet build stubs/XdgOpen/XdgOpen.vbproj -nologo -v q
mkdir -p stubs/XdgOpen/bin
gcc -shared -fPIC -O2 -o stubs/XdgOpen/bin/libshellexec.so stubs/XdgOpen/shellexec.c -ldl
export PATH="$PWD/stubs/XdgOpen:$PATH"
export LD_PRELOAD="$PWD/stubs/XdgOpen/bin/libshellexec.so${LD_PRELOAD:+:$LD_PRELOAD}"
