#!/bin/bash
# Starts the program here: MariaDB and the stand-ins (servicios.sh), a build, its settings pointed at this
# machine, then the login window under Mono in es-MX (in Xvfb on display :99 when there is no display).
# Files the program writes in its working folder stay in ~/.sistema-administrativo.
set -u
cd "$(dirname "$0")"
bash servicios.sh || exit 1
dotnet build -nologo -v q src/SistemaAdministrativo.vbproj || exit 1
exe=$PWD/src/bin/Debug/net48
cp "${STUBS_DIR:-/tmp/wisp-stubs}/libwinspool.so" "$exe/libwinspool.drv.so" 2>/dev/null
export PATH="$PWD/stubs/bin:$PATH"
# The program's own folder C:\sistema (connection in par.txt, router, labels), as a Windows install has it:
# under Mono a folder of that name in the working folder. An older start left the connection in a plain
# file of that name; it becomes the folder's par.txt.
mkdir -p ~/.sistema-administrativo && cd ~/.sistema-administrativo || exit 1
[ -f 'C:\sistema' ] && mv 'C:\sistema' par.txt && mkdir 'C:\sistema' && mv par.txt 'C:\sistema/'
mkdir -p 'C:\sistema'
# The program's settings point the router and the update portal at the stand-ins: the router file there
# (plain key=value lines are read; the program encrypts it on its next save) and, once the database
# wisp_op exists, the setting url_actualizacion in its table configuracion.
[ -f 'C:\sistema/mikrotik.txt' ] || printf '%s\n' host=127.0.0.1 puerto=2222 usuario=admin clave=admin \
    host_balanceador=127.0.0.2 usuario_antena=ubnt clave_antena=clave-antena > 'C:\sistema/mikrotik.txt'
( for i in $(seq 900); do
    mysql -uwisp -pwisp -h127.0.0.1 wisp_op -e "INSERT INTO configuracion (clave, valor, fecha)
        VALUES ('url_actualizacion', 'http://127.0.0.1:8097/api/actualizacion/', NOW())
        ON DUPLICATE KEY UPDATE valor = VALUES(valor)" 2>/dev/null && break
    sleep 2
  done ) &
# The program is written for Mexico (amounts in pesos, dates and months in Spanish).
export LANG=es_MX.UTF-8
[ -n "${LC_ALL:-}" ] && export LC_ALL=es_MX.UTF-8
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    export DISPLAY=:99
    sleep 1
fi
exec mono "$exe/SistemaAdministrativo.exe"
