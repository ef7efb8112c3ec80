#!/usr/bin/env bash
# Starts the whole back end on this machine: MariaDB (creating and loading the databases when
# empty), the stand-ins of stubs/, the Web API under fastcgi-mono-server4 behind nginx.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
mkdir -p "$run"
export MONO_IOMAP=all
# The back end runs as on its host in Mexico: local time and culture of Mexico City.
export TZ=America/Mexico_City LANG=es_MX.UTF-8

# MexicoTime asks for the Windows zone id.
ln -sfn America/Mexico_City "/usr/share/zoneinfo/Central Standard Time (Mexico)"

"$root/scripts/db-start.sh"

# start_bg NAME COMMAND...: runs a program in the background, its pid in .run/NAME.pid.
start_bg() {
    local name=$1; shift
    if [ -f "$run/$name.pid" ] && kill -0 "$(cat "$run/$name.pid")" 2>/dev/null; then return; fi
    nohup "$@" >"$run/$name.log" 2>&1 &
    echo $! >"$run/$name.pid"
}

# Mail (EmailController): the code's host smtp.tienda.example:587 (STARTTLS and a login) is this
# machine, where the SMTP sink of stubs/ stores each message under .run/mail. Its certificate is made
# here and trusted by the system and by Mono (update-ca-certificates runs Mono's cert-sync); each
# certificate gets a subject of its own, since cert-sync drops a new one whose subject equals the old one's.
grep -q "smtp\.tienda\.example" /etc/hosts || echo "127.0.0.1 smtp.tienda.example" >>/etc/hosts
smtp=$run/smtp
if [ ! -f "$smtp/smtp.pfx" ]; then
    mkdir -p "$smtp"
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/O=SmtpSink $(date +%s%N)/CN=smtp.tienda.example" \
        -addext subjectAltName=DNS:smtp.tienda.example -keyout "$smtp/key.pem" -out "$smtp/cert.pem" 2>/dev/null
    openssl pkcs12 -export -in "$smtp/cert.pem" -inkey "$smtp/key.pem" -out "$smtp/smtp.pfx" -passout pass: \
        -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
fi
if ! cmp -s "$smtp/cert.pem" /usr/local/share/ca-certificates/smtp.tienda.example.crt; then
    cp "$smtp/cert.pem" /usr/local/share/ca-certificates/smtp.tienda.example.crt
    update-ca-certificates >/dev/null 2>&1
fi
start_bg smtpsink mono "$root/stubs/SmtpSink/bin/Debug/SmtpSink.exe" 587 "$smtp/smtp.pfx" "$run/mail"

start_bg sap mono "$root/stubs/SapServer/bin/Debug/SapServer.exe" 8091
mkdir -p "$run/pac"
start_bg pac mono "$root/stubs/PacServer/bin/Debug/PacServer.exe" 8090 "$run/pac/timbrados.txt"

web=$root/AlraTecPoSWebAPI/src
mkdir -p "$web/uploads" "$web/cfdi" "$web/tmp" "$web/images/productos" "$web/images/promociones"
mkdir -p "$web/SQLScripts" && cp "$root/AlraTecPoSClassLibrary/src/Model/schema.sql" "$web/SQLScripts/"
start_bg fastcgi fastcgi-mono-server4 --applications=/:"$web" --socket=tcp:127.0.0.1:9000

# A branch server beside the central one: the same files, with a Web.config of its own (branch
# settings, its own database alratecsuc, the central server as ServidorWebAPI).
suc=$run/sucursal
mkdir -p "$suc"
for f in "$web"/*; do [ "$(basename "$f")" = Web.config ] || ln -sfn "$f" "$suc/"; done
sed -e 's|<setting name="ServidorCentral" serializeAs="String"><value>True|<setting name="ServidorCentral" serializeAs="String"><value>False|' \
    -e 's|<setting name="ServidorSucursal" serializeAs="String"><value>False|<setting name="ServidorSucursal" serializeAs="String"><value>True|' \
    -e '/name="AlraTecPoSEntities"/s|database=alratecpos|database=alratecsuc|' "$web/Web.config" >"$suc/Web.config"
start_bg fastcgi-sucursal fastcgi-mono-server4 --applications=/:"$suc" --socket=tcp:127.0.0.1:9001

# The central's install/ folder, the downloads of the WinApp's update and installation items
# (FrmInicial.DotNetFramework/.SQLServer/.IIS/.DownloadWinAppWebApp/.Sincronizar), each laid out
# as its item extracts and runs it: the WinApp and the Web API as built here, stubs/Install (the web front end's stand-in, the backup script), and the
# installers, copy.bat among them, each the SetupProgram stand-in under the installer's name.
inst=$run/install stage=$run/install.d setup=$root/stubs/SetupProgram/bin/Debug/SetupProgram.exe
rm -rf "$inst" "$stage" && mkdir -p "$inst" "$stage/webapi/webapi" "$stage/v35" "$stage/v48"
mkdir -p "$stage/winapp" && cp -r "$root/AlraTecPoSWinApp/src/bin" "$stage/winapp/winapp" && cp "$setup" "$stage/winapp/winapp/__copy.txt"
(cd "$web" && cp -r bin Global.asax Web.config Views App_Browsers email templates tickets "$stage/webapi/webapi/")
cp "$setup" "$stage/v35/dotNetFramework.v35.sp1.exe" && cp "$setup" "$stage/v48/dotNetFramework.v48.exe"
for x in x64 x86; do
    mkdir -p "$stage/sql.$x/sqlServerExpress2014.$x" "$stage/rewrite.$x"
    cp "$setup" "$stage/sql.$x/sqlServerExpress2014.$x/install.bat" && cp "$setup" "$stage/rewrite.$x/IIS.UrlRewriteModule.$x.msi"
done
# zip_dir ZIP DIR: install/ZIP holds what DIR holds.
zip_dir() { (cd "$2" && zip -qr "$inst/$1" .); }
zip_dir winapp.zip "$stage/winapp"; zip_dir webapi.zip "$stage/webapi"
zip_dir webapp.zip "$root/stubs/Install/webapp"; zip_dir db.zip "$root/stubs/Install/db"
zip_dir dotNetFramework.v35.sp1.zip "$stage/v35"; zip_dir dotNetFramework.v48.zip "$stage/v48"
for x in x64 x86; do zip_dir "sqlServerExpress2014.$x.zip" "$stage/sql.$x"; zip_dir "IIS.UrlRewriteModule.$x.zip" "$stage/rewrite.$x"; done
rm -rf "$stage"

sed -e "s|@RUN@|$run|g" -e "s|@WEB@|$web|g" -e "s|@SUC@|$suc|g" "$root/scripts/nginx.conf.in" >"$run/nginx.conf"
[ -f "$run/nginx.pid" ] && kill -0 "$(cat "$run/nginx.pid")" 2>/dev/null || nginx -c "$run/nginx.conf"

for port in 8080 8081; do
    for _ in $(seq 1 120); do
        case $(curl -s -o /dev/null -w '%{http_code}' -m 120 http://127.0.0.1:$port/) in 000|502) ;; *) break ;; esac
        sleep 1
    done
done
echo "Web API: http://127.0.0.1:8080/ (central), http://127.0.0.1:8081/ (branch)"
