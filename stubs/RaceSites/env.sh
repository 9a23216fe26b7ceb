# Stand-in race data servers (stubs/RaceSites): builds the HTTPS proxy, makes its test CA once
# (Mono trusts it through cert-sync --user), starts it on 127.0.0.1 (a free port) serving the
# folder $RACESITES_DIR (default tests/data/web) and points https_proxy at it.
_rs=stubs/RaceSites
_out=$(dotnet build $_rs/RaceSites.vbproj -nologo -v q -clp:ErrorsOnly) || { echo "$_out"; false; }
_cert=$_rs/obj/cert
if [ ! -f $_cert/server.pfx ]; then
    mkdir -p $_cert
    openssl req -x509 -newkey rsa:2048 -nodes -keyout $_cert/ca.key -out $_cert/ca.pem -days 3650 \
        -subj "/CN=BoatRaceCom race sites test CA" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -keyout $_cert/server.key -out $_cert/server.csr \
        -subj "/CN=www.boatrace.jp" 2>/dev/null
    printf 'subjectAltName=DNS:www.boatrace.jp,DNS:www1.mbrace.or.jp,DNS:kyoteibiyori.com\nbasicConstraints=CA:FALSE\nextendedKeyUsage=serverAuth\n' > $_cert/ext
    openssl x509 -req -in $_cert/server.csr -CA $_cert/ca.pem -CAkey $_cert/ca.key -CAcreateserial \
        -out $_cert/server.pem -days 3650 -extfile $_cert/ext 2>/dev/null
    cert-sync --user $_cert/ca.pem >/dev/null
    openssl pkcs12 -export -out $_cert/server.pfx -inkey $_cert/server.key -in $_cert/server.pem \
        -passout pass: -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
fi
_port=$(mktemp -u)
mono $_rs/bin/Debug/net48/RaceSites.exe "${RACESITES_DIR:-tests/data/web}" $_cert/server.pfx $_port &
for _i in $(seq 100); do [ -s $_port ] && break; sleep 0.1; done
export https_proxy="http://127.0.0.1:$(cat $_port)"
# HTTPS to the loopback (other stand-ins) goes direct, not through this proxy
export no_proxy="${no_proxy:+$no_proxy,}localhost,127.0.0.1"
rm -f $_port
