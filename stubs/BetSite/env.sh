# Stand-in for the betting site (stubs/BetSite): builds it, starts it on a free 127.0.0.1 port and exports its
# address as BET_SITE_URL (the stand-in msedgedriver sends the site's address there).
_bs="$PWD/stubs/BetSite"
dotnet build "$_bs/BetSite.vbproj" -nologo -v q -o "$_bs/bin/out" >/dev/null
_bslog=$(mktemp)
mono "$_bs/bin/out/BetSite.exe" > "$_bslog" &
for _i in $(seq 150); do [ -s "$_bslog" ] && break; sleep 0.1; done
BET_SITE_URL=$(head -n 1 "$_bslog")
export BET_SITE_URL
