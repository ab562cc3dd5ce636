#!/bin/bash
set -e
cd "$(dirname "$0")"
R=$PWD D=$PWD/.run

detener() {
    kill $(cat $D/*.pid) && rm -f $D/*.pid
    [ -S $D/db.sock ] && mariadb-admin -S $D/db.sock shutdown
}

iniciar() {
    command -v mono fastcgi-mono-server4 nginx mariadbd >/dev/null || { apt-get update &&
        DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mono-fastcgi-server4 nginx-light mariadb-server; }
    detener 2>/dev/null || true
    dotnet build src/sammweb.vbproj
    mkdir -p $D
    [ -d $D/db ] || mariadb-install-db --datadir=$D/db --user=root >$D/db.log
    mariadbd --datadir=$D/db --user=root --port=3307 --bind-address=127.0.0.1 --socket=$D/db.sock &
    until mariadb -S $D/db.sock -e '' 2>/dev/null; do sleep 1; done
    mariadb -S $D/db.sock < sql/esquema.sql
    cat > $D/nginx.conf <<CONF
pid $D/nginx.pid;
events {}
http { server { listen 127.0.0.1:8080; root $R/src; location / {
    include /etc/nginx/fastcgi.conf;
    fastcgi_param PATH_INFO "";
    fastcgi_pass 127.0.0.1:9001; } } }
CONF
    fastcgi-mono-server4 /applications=/:$R/src/ /socket=tcp:127.0.0.1:9001 >$D/fcgi.log 2>&1 &
    echo $! > $D/fcgi.pid
    nginx -c $D/nginx.conf
    until curl -sf -o /dev/null http://127.0.0.1:8080/firma.asmx; do sleep 1; done
}

case "$1" in
    start) iniciar; echo "http://127.0.0.1:8080/forms/ejemplo/ejemplo.aspx" ;;
    stop) detener ;;
    test) iniciar; trap detener EXIT
          dotnet build tests/pruebas.vbproj
          mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/pruebas.dll -noappdomain ;;
esac
