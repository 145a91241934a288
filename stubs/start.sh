#!/bin/bash
# Starts the stand-ins for what is outside the program (router, balancer, antennas, rack server, receipt
# reader, update portal, network monitor) on 127.0.0.0/8 and builds the winspool stand-in; used when
# running/testing here, not part of the program. Settings by environment variables (defaults below); see
# README.md. Stop: stop.sh
# (OMP_THREAD_LIMIT=1: tesseract reads a receipt in a fraction of a second instead of tens on a busy machine.)
set -u
AQUI=$(cd "$(dirname "$0")" && pwd)
PY=${PYTHON:-/usr/bin/python3}
export STUBS_DIR=${STUBS_DIR:-/tmp/wisp-stubs}
MIKROTIK_HOST=${MIKROTIK_HOST:-127.0.0.1}
BALANCEADOR_HOST=${BALANCEADOR_HOST:-127.0.0.2}
MIKROTIK_PUERTO=${MIKROTIK_PUERTO:-2222}
MIKROTIK_USUARIO=${MIKROTIK_USUARIO:-admin}
MIKROTIK_CLAVE=${MIKROTIK_CLAVE:-admin}
ANTENAS=${ANTENAS-127.0.0.3:airos 127.0.0.4:routeros}
ANTENA_USUARIO=${ANTENA_USUARIO:-ubnt}
ANTENA_CLAVE=${ANTENA_CLAVE:-clave-antena}
export OMP_THREAD_LIMIT=1 RACK_ESCUCHA=127.0.0.1 RACK_PUERTO=${RACK_PUERTO:-8080} LECTOR_PUERTO=${LECTOR_PUERTO:-8098}
export RACK_CARPETA=${RACK_CARPETA:-$STUBS_DIR/fotos} WISP_BD=${WISP_BD:-wisp_op}
export ACTUALIZACION_ESCUCHA=127.0.0.1 ACTUALIZACION_PUERTO=${ACTUALIZACION_PUERTO:-8097}
export ACTUALIZACION_VERSION=${ACTUALIZACION_VERSION:-16.9}
export WISP_ETIQUETAS=${WISP_ETIQUETAS:-/tmp/etiquetas}

mkdir -p "$STUBS_DIR" "$RACK_CARPETA" "$WISP_ETIQUETAS"
cd "$STUBS_DIR" || exit 1
fallas=0

corre() { [ -f "$1.pid" ] && kill -0 "$(cat "$1.pid")" 2>/dev/null; }

arrancar() {  # nombre, comando...
    local nombre=$1; shift
    if corre "$nombre"; then echo "$nombre ya corre"; return; fi
    nohup "$@" > "$nombre.log" 2>&1 &
    echo $! > "$nombre.pid"
}

estado() {  # semilla, copia: estado nuevo en cada arranque, salvo STUBS_CONSERVAR=1
    if [ "${STUBS_CONSERVAR:-0}" != 1 ] || [ ! -f "$2" ]; then cp "$AQUI/estado/$1" "$2"; fi
}

mikrotik() {  # nombre, host:puerto, tipo, usuario, clave, semilla
    corre "$1" || estado "$6" "$STUBS_DIR/$1.json"
    arrancar "$1" "$PY" "$AQUI/mikrotik.py" --escucha "$2" --tipo "$3" --usuario "$4" --clave "$5" \
        --estado "$STUBS_DIR/$1.json" --llave "$STUBS_DIR/llave-ssh"
}

# La llave del host se crea una vez, antes de arrancar varios servidores a la vez.
[ -f llave-ssh ] || "$PY" -c "import paramiko,sys; paramiko.RSAKey.generate(2048).write_private_key_file(sys.argv[1])" llave-ssh

mikrotik router "$MIKROTIK_HOST:$MIKROTIK_PUERTO" routeros "$MIKROTIK_USUARIO" "$MIKROTIK_CLAVE" router.json
mikrotik balanceador "$BALANCEADOR_HOST:$MIKROTIK_PUERTO" routeros "$MIKROTIK_USUARIO" "$MIKROTIK_CLAVE" balanceador.json
esperar_ssh="$MIKROTIK_HOST:$MIKROTIK_PUERTO $BALANCEADOR_HOST:$MIKROTIK_PUERTO"
# Las antenas se entran siempre por el puerto 22 (DiagnosticoAntena): hace falta ser root.
for antena in $ANTENAS; do
    ip=${antena%%:*}; tipo=${antena##*:}
    if [ "$(id -u)" != 0 ]; then echo "antena $ip omitida: el puerto 22 pide root"; continue; fi
    if [ "$tipo" = airos ]; then
        mikrotik "antena-$ip" "$ip:22" airos "$ANTENA_USUARIO" "$ANTENA_CLAVE" antena-airos.json
    else
        mikrotik "antena-$ip" "$ip:22" routeros "$MIKROTIK_USUARIO" "$MIKROTIK_CLAVE" antena-routeros.json
    fi
    esperar_ssh="$esperar_ssh $ip:22"
done

arrancar rack "$PY" "$AQUI/rack.py"
# El monitor de la red escribe en la base WISP_BD por el router: si aún no existe, reintenta en cada ronda.
export MIKROTIK_HOST MIKROTIK_PUERTO MIKROTIK_USUARIO MIKROTIK_CLAVE
arrancar monitor "$PY" "$AQUI/monitor.py"

# El instalador que publica el portal: un ejecutable de .NET chico (corre con mono).
if [ -z "${ACTUALIZACION_ARCHIVO:-}" ]; then
    export ACTUALIZACION_ARCHIVO=$STUBS_DIR/instalador.exe
    if [ ! -f "$ACTUALIZACION_ARCHIVO" ] && ! mcs -nologo -out:"$ACTUALIZACION_ARCHIVO" "$AQUI/instalador.cs" > mcs.log 2>&1; then
        echo "no se pudo compilar el instalador (mcs): ver $STUBS_DIR/mcs.log"; fallas=1
    fi
fi
portal=""
if [ -f "$ACTUALIZACION_ARCHIVO" ]; then arrancar actualizacion "$PY" "$AQUI/actualizacion.py"; portal=1; fi

# winspool.drv: Mono lo busca como libwinspool.drv.so junto al .exe (WISP_EXE_DIR) o por un dllmap.
if gcc -shared -fPIC -O2 -o "$STUBS_DIR/libwinspool.so" "$AQUI/winspool.c" 2> gcc.log; then
    [ -n "${WISP_EXE_DIR:-}" ] && cp "$STUBS_DIR/libwinspool.so" "$WISP_EXE_DIR/libwinspool.drv.so"
else
    echo "no se pudo compilar winspool.c: ver $STUBS_DIR/gcc.log"; fallas=1
fi

# Esperar a que contesten (hasta 30 s).
"$PY" - "$esperar_ssh" <<EOF || fallas=1
import socket, sys, time, urllib.request
pendientes = ["ssh:" + x for x in sys.argv[1].split()] + ["http://127.0.0.1:$LECTOR_PUERTO/salud",
    "http://127.0.0.1:$RACK_PUERTO/foto/x"] + (["http://127.0.0.1:$ACTUALIZACION_PUERTO/api/actualizacion/Wisp"] if "$portal" else [])
limite = time.time() + 30
while pendientes and time.time() < limite:
    for p in list(pendientes):
        try:
            if p.startswith("ssh:"):
                h, pu = p[4:].rsplit(":", 1)
                with socket.create_connection((h, int(pu)), 2) as s:
                    if s.recv(64).startswith(b"SSH-"): pendientes.remove(p)
            else:
                try: urllib.request.urlopen(p, timeout=2)
                except urllib.error.HTTPError: pass  # contestó (401/404 también es contestar)
                pendientes.remove(p)
        except OSError:
            pass
    time.sleep(0.3)
for p in pendientes: print("no contesta:", p)
sys.exit(1 if pendientes else 0)
EOF

if [ $fallas = 0 ]; then echo "stand-ins listos en $STUBS_DIR (pids *.pid, bitácoras *.log)"; else echo "algún stand-in falló: ver $STUBS_DIR/*.log"; fi
exit $fallas
