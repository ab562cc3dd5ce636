#!/bin/bash
# ./samm.sh test : instala lo que falta, compila, levanta MariaDB y el sitio, corre las pruebas
# ./samm.sh start: compila y levanta MariaDB y el sitio en http://127.0.0.1:8080/   (./samm.sh stop lo detiene)
set -e
cd "$(dirname "$0")"
R=$PWD D=$PWD/.run
export MONO_IOMAP=all

instalar() {
    for t_cmd in mono fastcgi-mono-server4 nginx mariadbd; do
        command -v $t_cmd >/dev/null || { apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete mono-fastcgi-server4 nginx-light mariadb-server; break; }
    done
}

detener() {
    [ -f $D/nginx.pid ] && nginx -c $D/nginx.conf -s stop 2>/dev/null
    [ -f $D/fcgi.pid ] && kill $(cat $D/fcgi.pid) 2>/dev/null
    [ -S $D/db.sock ] && mariadb-admin -S $D/db.sock shutdown
    rm -f $D/*.pid
}

iniciar() {
    detener || true
    dotnet build src/sammweb.vbproj
    mkdir -p $D
    [ -d $D/db ] || mariadb-install-db --datadir=$D/db --user=root >$D/db.log
    mariadbd --datadir=$D/db --user=root --port=3307 --bind-address=127.0.0.1 --skip-name-resolve \
        --socket=$D/db.sock --pid-file=$D/db.pid --log-error=$D/db.err &
    until mariadb -S $D/db.sock -e '' 2>/dev/null; do sleep 1; done
    mariadb -S $D/db.sock < sql/esquema.sql
    cat > $D/nginx.conf <<CONF
pid $D/nginx.pid;
error_log $D/nginx.err;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $R/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9001;
        }
    }
}
CONF
    fastcgi-mono-server4 /applications=/:$R/src/ /socket=tcp:127.0.0.1:9001 >$D/fcgi.log 2>&1 &
    echo $! > $D/fcgi.pid
    nginx -c $D/nginx.conf
    until curl -sf -o /dev/null http://127.0.0.1:8080/firma.asmx; do sleep 1; done
    echo "Sitio: http://127.0.0.1:8080/forms/ejemplo/ejemplo.aspx"
}

case "$1" in
    start) instalar; iniciar ;;
    stop) detener ;;
    test) instalar; iniciar; trap detener EXIT
          dotnet build tests/pruebas.vbproj
          mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/pruebas.dll -noappdomain ;;
    *) echo "uso: $0 test|start|stop"; exit 2 ;;
esac
