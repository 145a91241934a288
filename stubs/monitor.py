#!/usr/bin/python3
# Stand-in for the network monitor (the separate program that watches the network and fills the monitoring
# tables the program only reads: Monitoreo en vivo, the client screen's Estado / Consumo columns), used when
# running/testing here; not part of the program. Every round it pings each target through the router over SSH,
# reads the router's list of cut clients and the hotspot users' counters, and writes monitoreo_servicio,
# monitoreo_incidencia, monitoreo_disponibilidad and monitoreo_consumo of the program's database.
import ipaddress, os, re, time
import paramiko, pymysql

SEGUNDOS = int(os.environ.get("MONITOR_SEGUNDOS", "30"))  # entre rondas
PINGS = int(os.environ.get("MONITOR_PINGS", "2"))  # count= de cada /ping
LISTA = os.environ.get("LISTA_BLOQUEO", "cortados")  # address-list de cortados (la del programa por omisión)
BD = dict(host=os.environ.get("WISP_BD_HOST", "127.0.0.1"), port=int(os.environ.get("WISP_BD_PUERTO", "3306")),
          user=os.environ.get("WISP_BD_USUARIO", "wisp"), password=os.environ.get("WISP_BD_CLAVE", "wisp"),
          database=os.environ.get("WISP_BD", "wisp_op"), charset="utf8mb4", autocommit=True)
ROUTER = dict(hostname=os.environ.get("MIKROTIK_HOST", "127.0.0.1"), port=int(os.environ.get("MIKROTIK_PUERTO", "2222")),
              username=os.environ.get("MIKROTIK_USUARIO", "admin"), password=os.environ.get("MIKROTIK_CLAVE", "admin"),
              look_for_keys=False, allow_agent=False, timeout=10)


def ip_valida(ip):
    try:
        ipaddress.ip_address(ip)
        return True
    except ValueError:
        return False


def ejecutar(ssh, comando):
    """Lo que el router contesta (un error va a stderr y aquí cuenta como respuesta vacía)."""
    _, salida, _ = ssh.exec_command(comando, timeout=60)
    return salida.read().decode("utf-8", "replace")


def objetivos(c):
    """Pone monitoreo_servicio al día con lo que se vigila y devuelve [(id, ip)]."""
    c.execute("SELECT id, TRIM(ip) FROM cliente WHERE estatus = 1 AND TRIM(COALESCE(ip, '')) <> ''")
    clientes = {cid: ip for cid, ip in c.fetchall() if ip_valida(ip)}
    # Los equipos de la red; los del cliente (cpe_cliente) no: al cliente se le vigila por su IP.
    c.execute("SELECT comunidad_id, TRIM(ip), nombre FROM comunidad_dispositivo "
              "WHERE activo = 1 AND rol <> 'cpe_cliente' AND TRIM(ip) <> ''")
    equipos = {(com, ip): nombre for com, ip, nombre in c.fetchall() if ip_valida(ip)}
    c.execute("SELECT id, cliente_id, comunidad_id, ip FROM monitoreo_servicio")
    for sid, cid, com, ip in c.fetchall():
        if cid in clientes:
            c.execute("UPDATE monitoreo_servicio SET ip = %s WHERE id = %s", (clientes.pop(cid), sid))
        elif cid is None and (com, ip) in equipos:
            c.execute("UPDATE monitoreo_servicio SET nombre = %s WHERE id = %s", (equipos.pop((com, ip)), sid))
        else:  # ya no se vigila (baja, sin IP, equipo inactivo o con otra IP)
            c.execute("DELETE FROM monitoreo_servicio WHERE id = %s", (sid,))
    for cid, ip in clientes.items():
        c.execute("INSERT INTO monitoreo_servicio (cliente_id, ip) VALUES (%s, %s)", (cid, ip))
    for (com, ip), nombre in equipos.items():
        c.execute("INSERT INTO monitoreo_servicio (nombre, comunidad_id, ip) VALUES (%s, %s, %s)", (nombre, com, ip))
    c.execute("SELECT id, ip FROM monitoreo_servicio")
    return c.fetchall()


def ping(ssh, ip):
    """Los ms del ping a través del router, como lo hace el programa; None si no contestó."""
    texto = ejecutar(ssh, "/ping address=%s count=%d" % (ip, PINGS))
    recibidos = re.findall(r"received=(\d+)", texto)
    if not recibidos or int(recibidos[-1]) == 0:
        return None
    rtt = re.findall(r"avg-rtt=(\d+(?:\.\d+)?)(ms|s)?", texto)
    if not rtt:
        return 0
    return round(float(rtt[-1][0]) * (1000 if rtt[-1][1] == "s" else 1))


def cortados(ssh):
    """Las direcciones de la lista de cortados, la que llena el programa al cortar."""
    return set(ejecutar(ssh, ':foreach x in=[/ip firewall address-list find list="%s"] do={'
                             ':put [/ip firewall address-list get $x address]}' % LISTA.replace('"', '\\"')).split())


def contadores(ssh):
    """{cuenta: (bytes-in, bytes-out)} de los usuarios del hotspot, leídos como LeerConsumoHotspot."""
    texto = ejecutar(ssh, ':foreach x in=[/ip hotspot user find] do={:put ([/ip hotspot user get $x name].","'
                          '.[:tostr [/ip hotspot user get $x bytes-in]].","'
                          '.[:tostr [/ip hotspot user get $x bytes-out]])}')
    res = {}
    for linea in texto.splitlines():
        partes = linea.strip().split(",")
        if len(partes) >= 3 and partes[0] and partes[1].isdigit() and partes[2].isdigit():
            res[partes[0].upper()] = (int(partes[1]), int(partes[2]))
    return res


def ronda():
    with pymysql.connect(**BD) as cn, cn.cursor() as c, paramiko.SSHClient() as ssh:
        lista = objetivos(c)
        ssh.set_missing_host_key_policy(paramiko.AutoAddPolicy())
        ssh.connect(**ROUTER)
        cortadas = cortados(ssh)
        arriba = abajo = 0
        for sid, ip in lista:
            ms = ping(ssh, ip)
            if ms is not None:
                arriba += 1
                c.execute("UPDATE monitoreo_servicio SET estado = 'EN_LINEA', caido_desde = NULL, ping_ms = %s, "
                          "ultima_lectura = NOW() WHERE id = %s", (ms, sid))
                c.execute("UPDATE monitoreo_incidencia SET fin = NOW() WHERE objetivo_id = %s AND fin IS NULL", (sid,))
            else:
                abajo += 1
                c.execute("UPDATE monitoreo_servicio SET estado = 'CAIDO', caido_desde = COALESCE(caido_desde, NOW()), "
                          "ping_ms = NULL, ultima_lectura = NOW() WHERE id = %s", (sid,))
                c.execute("SELECT COUNT(*) FROM monitoreo_incidencia WHERE objetivo_id = %s AND fin IS NULL", (sid,))
                if c.fetchone()[0] == 0:
                    c.execute("INSERT INTO monitoreo_incidencia (objetivo_id, ip, inicio, detalle) VALUES (%s, %s, NOW(), %s)",
                              (sid, ip, "sin respuesta a %d ping(s) desde el router" % PINGS))
            corte = int(ip in cortadas)
            c.execute("UPDATE monitoreo_servicio SET cortado = %s, cortado_desde = IF(%s = 1, COALESCE(cortado_desde, NOW()), NULL) "
                      "WHERE id = %s", (corte, corte, sid))
            # La hora de disponibilidad: el promedio del ping se calcula antes de sumar esta muestra a arriba.
            c.execute("INSERT INTO monitoreo_disponibilidad (objetivo_id, hora, muestras, arriba, abajo, ping_prom) "
                      "VALUES (%s, DATE_FORMAT(NOW(), '%%Y-%%m-%%d %%H:00:00'), 1, %s, %s, %s) ON DUPLICATE KEY UPDATE "
                      "ping_prom = IF(VALUES(arriba) = 0, ping_prom, ROUND((COALESCE(ping_prom, 0) * arriba + VALUES(ping_prom)) / (arriba + 1))), "
                      "muestras = muestras + 1, arriba = arriba + VALUES(arriba), abajo = abajo + VALUES(abajo)",
                      (sid, int(ms is not None), int(ms is None), ms))
        # Consumo: la cuenta del cliente es su usuario_mk o, si no tiene, su MAC (como ConsumoMensual).
        # bytes-out es lo que el router le mandó al cliente (su bajada); bytes-in, lo que subió.
        leidos = contadores(ssh)
        c.execute("SELECT id, UPPER(COALESCE(NULLIF(TRIM(usuario_mk), ''), TRIM(COALESCE(mac, '')))) FROM cliente WHERE estatus = 1")
        consumo = [(cid, leidos[cuenta]) for cid, cuenta in c.fetchall() if cuenta in leidos]
        for cid, (entrada, salida) in consumo:
            c.execute("INSERT INTO monitoreo_consumo (cliente_id, fecha, bytes_baja, bytes_sub) VALUES (%s, NOW(), %s, %s)",
                      (cid, salida, entrada))
        return "%d objetivo(s): %d en línea, %d caído(s), %d cortado(s); consumo de %d cliente(s)" % (
            len(lista), arriba, abajo, sum(ip in cortadas for _, ip in lista), len(consumo))


def main():
    print("monitor: base %s en %s:%d, router %s:%d, una ronda cada %d s" % (
        BD["database"], BD["host"], BD["port"], ROUTER["hostname"], ROUTER["port"], SEGUNDOS), flush=True)
    ultimo = ""
    while True:
        try:
            texto = ronda()
        except (pymysql.MySQLError, paramiko.SSHException, OSError, EOFError) as e:
            texto = "sin ronda (se reintenta): %r" % e  # la base aún no existe o el router no contesta
        if texto != ultimo:  # la bitácora anota sólo los cambios
            print(time.strftime("%Y-%m-%d %H:%M:%S"), texto, flush=True)
        ultimo = texto
        time.sleep(SEGUNDOS)


if __name__ == "__main__":
    main()
