#!/usr/bin/env bash
# Starts the WinApp, the branch's sync program, on stand-ins of its Windows host; the back end
# (scripts/start.sh) first. WinForms needs a display: run it under xvfb-run or with DISPLAY set.
# - Its folder C:\www\pos is /www/pos: Mono starts a program named C:\x\y from /x/y. Any other
#   Windows path Mono takes for one file name in the working folder, .run/winapp. There each
#   folder of /www/pos has its Windows names (c:\ and C:\, with and without a closing backslash)
#   as links to it, and so have the files the program names in full; the downloads it names in
#   full are files there, linked from /www/pos/install.
# - dism is stubs/dism, on the PATH.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
w=$root/.run/winapp
export TZ=America/Mexico_City LANG=es_MX.UTF-8 PATH=$root/stubs/dism:$PATH
mkdir -p "$w" /www/pos/{dotNetFramework/v3.5,dotNetFramework/v4.8,sqlServer/installer,urlRewrite,db,winapp,webapp,www} \
    /www/pos/{webapi/images/productos,webapi/images/promociones,install/winapp}
cd "$w"

# link TARGET NAME: links C:NAME and c:NAME (NAME a Windows path after its drive) to TARGET.
link() { ln -sfn "$1" "C:$2"; ln -sfn "$1" "c:$2"; }
for d in $(find /www -type d); do link "$d" "${d//\//\\}"; link "$d" "${d//\//\\}\\"; done
for f in install/winapp/__copy.txt install/winapp/copy.bat db/scripts/backup.sql dotNetFramework/v3.5/dotNetFramework.v35.sp1.exe \
    dotNetFramework/v4.8/dotNetFramework.v48.exe sqlServer/installer/sqlServerExpress2014.{x64,x86}/install.bat \
    urlRewrite/IIS.UrlRewriteModule.{x64,x86}.msi; do
    link "/www/pos/$f" "\\www\\pos\\${f//\//\\}"
done
for z in "$root"/.run/install/*.zip; do ln -sfn "$w/C:\\www\\pos\\install\\${z##*/}" "/www/pos/install/${z##*/}"; done

exec mono "$root/AlraTecPoSWinApp/src/bin/AlraTecPoSWinApp.exe"
