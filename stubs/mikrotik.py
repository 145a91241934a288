#!/usr/bin/python3
# Stand-in for a MikroTik router (RouterOS CLI over SSH) or an AirOS antenna (mca-status), used when
# running/testing here; not part of the program. State lives in memory and, with --estado, in a JSON file.
import argparse, ipaddress, json, os, re, socket, threading, time
import paramiko

# ---------------------------------------------------------------- tablas (menús con renglones)
# columnas: orden en que se imprimen; banderas: (letra, campo, valor que la prende)
TABLAS = {
    "ip dhcp-server lease": dict(columnas=["address", "mac-address", "client-id", "server", "status", "expires-after",
                                           "last-seen", "active-address", "active-mac-address", "active-server", "host-name", "comment"],
                                 banderas=[("X", "disabled", "yes"), ("D", "dynamic", "yes")],
                                 nuevo={"server": "all", "status": "waiting", "dynamic": "no", "disabled": "no", "last-seen": "never"}),
    "queue simple": dict(columnas=["name", "target", "parent", "max-limit", "limit-at", "priority", "queue", "comment"],
                         banderas=[("X", "disabled", "yes"), ("D", "dynamic", "yes")], unico=["name"],
                         repetido="failure: already have such name",
                         nuevo={"parent": "none", "max-limit": "0/0", "limit-at": "0/0", "priority": "8/8",
                                "queue": "default-small/default-small", "disabled": "no", "dynamic": "no"}),
    "ip hotspot user": dict(columnas=["server", "name", "password", "profile", "mac-address", "address", "rate-limit",
                                      "uptime", "bytes-in", "bytes-out", "comment"],
                            banderas=[("X", "disabled", "yes"), ("D", "dynamic", "yes")], unico=["name"],
                            repetido="failure: already have user with this name",
                            nuevo={"server": "all", "profile": "default", "uptime": "0s", "bytes-in": "0",
                                   "bytes-out": "0", "disabled": "no", "dynamic": "no"}),
    "ip hotspot active": dict(columnas=["server", "user", "address", "mac-address", "login-by", "uptime", "bytes-in", "bytes-out"],
                              banderas=[], nuevo={}),
    "ip hotspot host": dict(columnas=["mac-address", "address", "to-address", "server", "uptime"],
                            banderas=[("A", "authorized", "yes"), ("P", "bypassed", "yes")],
                            nuevo={"authorized": "no", "bypassed": "no"}),
    "ip hotspot ip-binding": dict(columnas=["mac-address", "address", "to-address", "server", "type", "comment"],
                                  banderas=[("X", "disabled", "yes")], nuevo={"type": "regular", "disabled": "no"}),
    "ppp secret": dict(columnas=["name", "service", "caller-id", "password", "profile", "remote-address", "rate-limit", "comment"],
                       banderas=[("X", "disabled", "yes")], unico=["name"],
                       repetido="failure: secret with the same name already exists",
                       nuevo={"service": "any", "profile": "default", "disabled": "no"}),
    "ppp active": dict(columnas=["name", "service", "caller-id", "address", "uptime"], banderas=[], nuevo={}),
    "ip firewall address-list": dict(columnas=["list", "address", "creation-time", "comment"],
                                     banderas=[("X", "disabled", "yes"), ("D", "dynamic", "yes")], unico=["list", "address"],
                                     nuevo={"disabled": "no", "dynamic": "no"}),
    "ip firewall filter": dict(columnas=["chain", "action", "src-address", "src-address-list", "comment"],
                               banderas=[("X", "disabled", "yes")], nuevo={"disabled": "no"}),
    "ip firewall connection": dict(columnas=["protocol", "src-address", "dst-address", "timeout"], banderas=[], nuevo={}),
    "ip neighbor": dict(columnas=["interface", "address", "mac-address", "identity", "platform", "version", "board"],
                        banderas=[], nuevo={}),
    "ip route": dict(columnas=["dst-address", "gateway", "gateway-status", "distance", "scope", "target-scope",
                               "routing-mark", "comment"],
                     banderas=[("X", "disabled", "yes"), ("A", "active", "yes"), ("S", "static", "yes")],
                     nuevo={"distance": "1", "scope": "30", "target-scope": "10", "disabled": "no", "static": "yes"}),
    "interface wireless registration-table": dict(columnas=["interface", "radio-name", "mac-address", "ap", "signal-strength",
                                                            "signal-to-noise", "tx-ccq", "tx-rate", "rx-rate", "uptime"],
                                                  banderas=[], nuevo={}),
}
CAMPOS_IP = {"address", "target", "remote-address", "src-address", "dst-address", "gateway"}
MENUS = set(TABLAS) | {"system identity", "system resource", "interface wireless", "interface ethernet"}


class ErrorRouter(Exception):
    pass


# ---------------------------------------------------------------- lector del guion de RouterOS
class Lector:
    """Parte el texto en sentencias; cada sentencia es una lista de piezas (tipo, ...)."""
    FIN_PALABRA = set(" \t\r\n;[]{}()\"")

    def __init__(self, texto):
        self.t, self.i = texto, 0

    def ver(self):
        return self.t[self.i] if self.i < len(self.t) else ""

    def espacios(self):
        while self.ver() in (" ", "\t", "\r") and self.ver() != "":
            self.i += 1

    def bloque(self, cierre=""):
        sentencias, actual = [], []
        while True:
            self.espacios()
            c = self.ver()
            if c == "":
                if cierre:
                    raise ErrorRouter("missing closing bracket (line 1 column %d)" % (self.i + 1))
                break
            if c == cierre:
                self.i += 1
                break
            if c in (";", "\n"):
                self.i += 1
                if actual:
                    sentencias.append(actual)
                actual = []
                continue
            if c in "]})":
                raise ErrorRouter("syntax error (line 1 column %d)" % (self.i + 1))
            actual.append(self.pieza())
        if actual:
            sentencias.append(actual)
        return sentencias

    def cadena(self):
        self.i += 1
        r = []
        while self.i < len(self.t) and self.t[self.i] != '"':
            if self.t[self.i] == "\\" and self.i + 1 < len(self.t):
                self.i += 1
                r.append({"n": "\n", "r": "\r", "t": "\t"}.get(self.t[self.i], self.t[self.i]))
            else:
                r.append(self.t[self.i])
            self.i += 1
        if self.ver() != '"':
            raise ErrorRouter("unterminated string (line 1 column %d)" % (self.i + 1))
        self.i += 1
        return ("cad", "".join(r))

    def valor(self):
        c = self.ver()
        if c == '"':
            return self.cadena()
        if c == "[":
            self.i += 1
            return ("sub", self.bloque("]"))
        if c == "{":
            self.i += 1
            return ("blq", self.bloque("}"))
        if c == "(":
            self.i += 1
            return ("exp", self.expresion())
        if c == "$":
            self.i += 1
            ini = self.i
            while self.ver() and (self.ver().isalnum() or self.ver() in "_-"):
                self.i += 1
            return ("var", self.t[ini:self.i])
        ini = self.i
        while self.ver() and self.ver() not in self.FIN_PALABRA:
            self.i += 1
        return ("pal", self.t[ini:self.i])

    def pieza(self):
        if self.ver() in '"[{($':
            return self.valor()
        ini = self.i
        while self.ver() and self.ver() not in self.FIN_PALABRA and self.ver() not in "=~":
            self.i += 1
        palabra = self.t[ini:self.i]
        if self.ver() in ("=", "~") and palabra and not palabra.startswith(":"):
            op = self.ver()
            self.i += 1
            return ("kv", palabra, op, self.valor())
        return ("pal", palabra)

    def expresion(self):
        """(a . b = c ...) -> lista de operandos y operadores."""
        elementos = []
        while True:
            self.espacios()
            c = self.ver()
            if c == "":
                raise ErrorRouter("missing closing parenthesis")
            if c == ")":
                self.i += 1
                return elementos
            dos = self.t[self.i:self.i + 2]
            if dos in ("!=", ">=", "<=", "&&", "||"):
                elementos.append(("op", dos))
                self.i += 2
            elif c in ".=<>":
                elementos.append(("op", c))
                self.i += 1
            else:
                elementos.append(self.valor())


# ---------------------------------------------------------------- el equipo
class Equipo:
    def __init__(self, ruta_estado, tipo):
        self.ruta, self.tipo = ruta_estado, tipo
        self.candado = threading.RLock()
        self.inicio = time.time()
        e = {}
        if ruta_estado and os.path.exists(ruta_estado):
            with open(ruta_estado, encoding="utf-8") as f:
                e = json.load(f)
        self.identidad = e.get("identidad", "MikroTik")
        self.recursos = e.get("recursos", {})
        self.hosts = e.get("hosts", {})
        self.interfaces = e.get("interfaces", [])
        self.mca = e.get("mca", {})
        self.siguiente = int(e.get("siguiente_id", 1))
        self.tablas = {n: [] for n in TABLAS}
        for nombre, renglones in e.get("tablas", {}).items():
            if nombre not in TABLAS:
                raise SystemExit("tabla desconocida en el estado: " + nombre)
            for r in renglones:
                self.agregar(nombre, {k: str(v) for k, v in r.items()}, validar=False)

    def guardar(self):
        if not self.ruta:
            return
        e = {"identidad": self.identidad, "recursos": self.recursos, "hosts": self.hosts,
             "interfaces": self.interfaces, "mca": self.mca, "siguiente_id": self.siguiente,
             "tablas": {n: [{k: v for k, v in r.items() if k != ".id"} for r in t] for n, t in self.tablas.items() if t}}
        tmp = self.ruta + ".tmp"
        with open(tmp, "w", encoding="utf-8") as f:
            json.dump(e, f, ensure_ascii=False, indent=1)
        os.replace(tmp, self.ruta)

    # ---- renglones
    def agregar(self, tabla, campos, validar=True):
        d = TABLAS[tabla]
        r = dict(d["nuevo"])
        r.update(campos)
        if tabla == "queue simple" and r.get("target") and "/" not in r["target"]:
            r["target"] += "/32"
        if tabla == "queue simple" and not r.get("name"):
            r["name"] = "queue%d" % (len(self.tablas[tabla]) + 1)
        if tabla == "ip firewall address-list":
            r.setdefault("creation-time", time.strftime("%b/%d/%Y %H:%M:%S").lower())
        if validar:
            self.validar(tabla, r)
            for clave in [d.get("unico")] if d.get("unico") else []:
                if any(all(o.get(k) == r.get(k) for k in clave) for o in self.tablas[tabla]):
                    raise ErrorRouter(d.get("repetido", "failure: already have such entry"))
        r[".id"] = "*%X" % self.siguiente
        self.siguiente += 1
        self.tablas[tabla].append(r)
        return r[".id"]

    def validar(self, tabla, r):
        for campo in CAMPOS_IP & set(r):
            v = r[campo]
            if v == "" or (tabla == "ip firewall connection") or (tabla == "ip route" and campo == "gateway" and not v[0].isdigit()):
                continue
            try:
                ipaddress.ip_network(v.split("-")[0], strict=False)
            except ValueError:
                raise ErrorRouter("invalid value for argument %s" % campo)
        if "mac-address" in r and r["mac-address"] and not re.fullmatch(r"([0-9A-Fa-f]{2}:){5}[0-9A-Fa-f]{2}", r["mac-address"]):
            raise ErrorRouter("invalid value for argument mac-address")

    def vista(self, tabla, r):
        """El renglón como lo muestra el router (campos calculados de las rutas)."""
        if tabla != "ip route":
            return r
        v = dict(r)
        gw = r.get("gateway", "")
        alcanzable = self.responde(gw)[0] if gw else True
        v["gateway-status"] = "%s %s" % (gw, ("reachable via " + r.get("interface", "")).strip() if alcanzable else "unreachable")
        v["active"] = "no"
        if r.get("disabled") != "yes" and alcanzable:
            rivales = [o for o in self.tablas[tabla] if o.get("dst-address") == r.get("dst-address")
                       and o.get("routing-mark", "") == r.get("routing-mark", "") and o.get("disabled") != "yes"
                       and (self.responde(o.get("gateway", ""))[0] if o.get("gateway") else True)]
            if int(r.get("distance", "1")) <= min(int(o.get("distance", "1")) for o in rivales):
                v["active"] = "yes"
        return v

    def renglones(self, tabla):
        return [self.vista(tabla, r) for r in self.tablas[tabla]]

    # ---- ping: sólo 127.0.0.0/8 y las direcciones que el router conoce; nunca sale tráfico
    def conocidas(self):
        ips = set()
        for nombre, t in self.tablas.items():
            if nombre in ("ip route", "ip firewall address-list", "ip firewall filter", "ip firewall connection"):
                continue
            for r in t:
                for campo in ("address", "target", "remote-address", "active-address"):
                    if r.get(campo):
                        ips.add(r[campo].split("/")[0])
        return ips

    def responde(self, ip):
        """(responde, rtt_ms, pérdida_%)"""
        datos = self.hosts.get(ip)
        if isinstance(datos, dict):
            return (datos.get("responde", True), float(datos.get("rtt", 1)), int(datos.get("perdida", 0)))
        try:
            if ipaddress.ip_address(ip) in ipaddress.ip_network("127.0.0.0/8"):
                return (True, 0.0, 0)
        except ValueError:
            return (False, 0, 100)
        return (ip in self.conocidas(), 1.0, 0)

    def ping(self, ip, cuenta):
        try:
            ipaddress.ip_address(ip)
        except ValueError:
            raise ErrorRouter("invalid value for argument address")
        vivo, rtt, perdida = self.responde(ip)
        recibidos = round(cuenta * (100 - perdida) / 100) if vivo else 0
        lineas = ["  SEQ HOST                                     SIZE TTL TIME  STATUS"]
        for n in range(cuenta):
            if n < recibidos:
                lineas.append("%5d %-40s %4d %3d %s" % (n, ip, 56, 64, fmt_ms(rtt)))
            else:
                lineas.append("%5d %-40s %25s" % (n, ip, "timeout"))
        resumen = "    sent=%d received=%d packet-loss=%d%%" % (cuenta, recibidos, (cuenta - recibidos) * 100 // max(cuenta, 1))
        if recibidos:
            resumen += " min-rtt=%s avg-rtt=%s max-rtt=%s" % (fmt_ms(rtt), fmt_ms(rtt), fmt_ms(rtt))
        return lineas + [resumen, ""]


def fmt_ms(x):
    return ("%dms" % x) if float(x).is_integer() else ("%.1fms" % x)


def cita(v):
    v = str(v)
    if v == "" or re.search(r"[\s\"\\$;=]", v):
        return '"' + v.replace("\\", "\\\\").replace('"', '\\"') + '"'
    return v


def a_texto(v):
    if isinstance(v, list):
        return ";".join(v)
    if isinstance(v, bool):
        return "true" if v else "false"
    return str(v)


def duracion(segundos):
    s = int(segundos)
    d, s = divmod(s, 86400)
    h, s = divmod(s, 3600)
    m, s = divmod(s, 60)
    return "".join("%d%s" % (n, u) for n, u in ((d, "d"), (h, "h"), (m, "m"), (s, "s")) if n) or "0s"


# ---------------------------------------------------------------- intérprete
class Interprete:
    def __init__(self, equipo):
        self.eq = equipo
        self.salida = []
        self.vars = {}
        self.cambio = False

    def correr(self, texto):
        for s in Lector(texto).bloque():
            self.sentencia(s, [])

    def correr_bloque(self, sentencias, ruta):
        r = None
        for s in sentencias:
            r = self.sentencia(s, ruta)
        return r

    def valor(self, p, ruta):
        t = p[0]
        if t in ("cad", "pal"):
            return p[1]
        if t == "var":
            if p[1] not in self.vars:
                raise ErrorRouter("no such variable: " + p[1])
            return self.vars[p[1]]
        if t == "sub":
            return self.correr_bloque(p[1], ruta)
        if t == "exp":
            return self.expresion(p[1], ruta)
        if t == "blq":
            return p[1]
        raise ErrorRouter("syntax error")

    def expresion(self, elementos, ruta):
        for grupo_ops in (("||",), ("&&",), ("=", "!=", ">", "<", ">=", "<=")):
            for k in range(len(elementos) - 1, -1, -1):
                if elementos[k][0] == "op" and elementos[k][1] in grupo_ops:
                    a = self.expresion(elementos[:k], ruta)
                    b = self.expresion(elementos[k + 1:], ruta)
                    return comparar(a, elementos[k][1], b)
        partes = [self.valor(e, ruta) for e in elementos if e[0] != "op"]
        if len(partes) == 1:
            return partes[0]
        return "".join(a_texto(x) for x in partes)

    def sentencia(self, piezas, ruta):
        cabeza = piezas[0]
        if cabeza[0] != "pal":
            return self.valor(cabeza, ruta)
        palabra = cabeza[1]
        if palabra.startswith(":"):
            return self.integrada(palabra[1:], piezas[1:], ruta)
        # ruta del menú: absoluta (/ip ...) o relativa a la del comando que la contiene
        k = 0
        if palabra.startswith("/"):
            ruta = [x for x in palabra.split("/") if x]
            k = 1
        else:
            ruta = list(ruta)
        while k < len(piezas) and piezas[k][0] == "pal" and any(
                m == " ".join(ruta + [piezas[k][1]]) or m.startswith(" ".join(ruta + [piezas[k][1]]) + " ") for m in MENUS):
            ruta.append(piezas[k][1])
            k += 1
        if ruta == ["ping"]:
            return self.ping(piezas[k:], [])
        if k >= len(piezas) or piezas[k][0] != "pal":
            nombre = "/".join(ruta) or palabra
            raise ErrorRouter("bad command name %s (line 1 column 1)" % nombre)
        verbo = piezas[k][1]
        menu = " ".join(ruta)
        if menu not in MENUS:
            raise ErrorRouter("bad command name %s (line 1 column 1)" % verbo)
        # argumentos: banderas sueltas, clave=valor y los "números" ([find], $x, 0)
        sueltas, pares, numeros = [], [], None
        for p in piezas[k + 1:]:
            if p[0] == "kv":
                pares.append((p[1], p[2], a_texto(self.valor(p[3], ruta))))
            elif p[0] == "pal" and (numeros is not None or not re.fullmatch(r"[\d,]+", p[1])):
                sueltas.append(p[1])
            else:
                numeros = self.valor(p, ruta)
        return self.comando(menu, verbo, sueltas, pares, numeros)

    def integrada(self, nombre, piezas, ruta):
        if nombre == "put":
            self.salida.append(a_texto(self.valor(piezas[0], ruta)) if piezas else "")
            return None
        if nombre == "len":
            v = self.valor(piezas[0], ruta)
            return len(v) if isinstance(v, (list, str)) else len(a_texto(v))
        if nombre == "tostr":
            return a_texto(self.valor(piezas[0], ruta))
        if nombre == "if":
            cond = self.valor(piezas[0], ruta)
            ramas = {p[1]: p[3] for p in piezas[1:] if p[0] == "kv"}
            rama = ramas.get("do") if es_verdad(cond) else ramas.get("else")
            if rama is not None:
                self.correr_bloque(rama[1], ruta)
            return None
        if nombre == "foreach":
            var = piezas[0][1]
            ops = {p[1]: p[3] for p in piezas[1:] if p[0] == "kv"}
            lista = self.valor(ops["in"], ruta)
            for x in (lista if isinstance(lista, list) else [lista]):
                self.vars[var] = x
                self.correr_bloque(ops["do"][1], ruta)
            return None
        raise ErrorRouter("bad command name %s (line 1 column 1)" % nombre)

    # ---- comandos sobre menús
    def ids(self, tabla, numeros):
        t = self.eq.tablas[tabla]
        if numeros is None:
            raise ErrorRouter("no such item")
        if isinstance(numeros, str):
            numeros = [x for x in re.split(r"[;,]", numeros) if x != ""]
        res = []
        for n in numeros:
            if n.startswith("*"):
                if not any(r[".id"] == n for r in t):
                    raise ErrorRouter("no such item")
                res.append(n)
            elif n.isdigit() and int(n) < len(t):
                res.append(t[int(n)][".id"])
            else:
                raise ErrorRouter("no such item")
        return res

    def filtrar(self, tabla, condiciones):
        res = []
        for r in self.eq.renglones(tabla):
            ok = True
            for campo, op, valor in condiciones:
                actual = r.get(campo, "")
                if op == "~":
                    ok = re.search(valor, actual) is not None
                else:
                    ok = actual == valor
                if not ok:
                    break
            if ok:
                res.append(r)
        return res

    def comando(self, menu, verbo, sueltas, pares, numeros):
        eq = self.eq
        if menu == "system identity":
            if verbo == "print":
                self.salida.append("  name: " + eq.identidad)
                return None
        if menu == "system resource" and verbo == "print":
            self.salida.extend(clave_valor(self.recursos()))
            return None
        if menu in ("interface wireless", "interface ethernet") and verbo == "monitor":
            tipo = "wlan" if menu.endswith("wireless") else "ether"
            propias = [i for i in eq.interfaces if i.get("type") == tipo]
            opciones = dict((k, v) for k, _, v in pares)
            cual = opciones.get("numbers", a_texto(numeros) if numeros is not None else (sueltas[0] if sueltas else ""))
            elegida = [i for i in propias if i.get("name") == cual] or (
                [propias[int(cual)]] if cual.isdigit() and int(cual) < len(propias) else [])
            if not elegida:
                raise ErrorRouter("no such item")
            self.salida.extend(clave_valor(elegida[0].get("monitor", {})))
            return None
        if menu not in TABLAS:
            raise ErrorRouter("bad command name %s (line 1 column 1)" % verbo)
        t = eq.tablas[menu]
        if verbo == "find":
            return [r[".id"] for r in self.filtrar(menu, pares)]
        if verbo == "print":
            donde = []
            if "where" in sueltas:
                donde = pares
            filas = self.filtrar(menu, donde)
            if numeros is not None:
                elegidos = set(self.ids(menu, numeros))
                filas = [r for r in filas if r[".id"] in elegidos]
            self.salida.extend(imprimir(menu, filas, "terse" if "terse" in sueltas else "detail"))
            return None
        if verbo == "add":
            self.cambio = True
            return eq.agregar(menu, dict((k, v) for k, _, v in pares))
        elegidos = self.ids(menu, numeros)
        if verbo == "get":
            if not elegidos or not sueltas:
                raise ErrorRouter("missing value for argument value-name")
            r = next(x for x in eq.renglones(menu) if x[".id"] == elegidos[0])
            if sueltas[0] not in r and sueltas[0] not in TABLAS[menu]["columnas"]:
                raise ErrorRouter("input does not match any value of value-name")
            return r.get(sueltas[0], "")
        cambios = {}
        if verbo == "set":
            cambios = dict((k, v) for k, _, v in pares)
        elif verbo == "make-static" and menu == "ip dhcp-server lease":
            cambios = {"dynamic": "no"}
        elif verbo == "reset-counters" and menu == "ip hotspot user":
            cambios = {"bytes-in": "0", "bytes-out": "0", "uptime": "0s"}
        elif verbo != "remove":
            raise ErrorRouter("bad command name %s (line 1 column 1)" % verbo)
        for r in list(t):
            if r[".id"] not in elegidos:
                continue
            if verbo == "remove":
                t.remove(r)
            else:
                nuevo = dict(r)
                nuevo.update(cambios)
                if menu == "queue simple" and "target" in cambios and "/" not in nuevo["target"]:
                    nuevo["target"] += "/32"
                eq.validar(menu, nuevo)
                r.update(nuevo)
            self.cambio = True
        return None

    def ping(self, piezas, ruta):
        opciones = {}
        for p in piezas:
            if p[0] == "kv":
                opciones[p[1]] = a_texto(self.valor(p[3], ruta))
            else:
                opciones.setdefault("address", a_texto(self.valor(p, ruta)))
        if "address" not in opciones:
            raise ErrorRouter("missing value for argument address")
        self.salida.extend(self.eq.ping(opciones["address"], int(opciones.get("count", "4"))))
        return None

    def recursos(self):
        r = {"uptime": duracion(time.time() - self.eq.inicio)}
        r.update({k: v for k, v in self.eq.recursos.items()})
        try:
            mem = dict(l.split(":", 1) for l in open("/proc/meminfo").read().splitlines() if ":" in l)
            r.setdefault("free-memory", "%dMiB" % (int(mem["MemAvailable"].split()[0]) // 1024))
            r.setdefault("total-memory", "%dMiB" % (int(mem["MemTotal"].split()[0]) // 1024))
            r.setdefault("cpu-count", str(os.cpu_count()))
            r.setdefault("cpu-load", str(min(100, int(os.getloadavg()[0] * 100 / (os.cpu_count() or 1)))))
        except OSError:
            pass
        return r


def es_verdad(v):
    if isinstance(v, bool):
        return v
    if isinstance(v, (int, float)):
        return v != 0
    return v not in ("", "false", "no", None, [])


def comparar(a, op, b):
    def num(x):
        try:
            return float(a_texto(x))
        except ValueError:
            return None
    if op in ("&&", "||"):
        return (es_verdad(a) and es_verdad(b)) if op == "&&" else (es_verdad(a) or es_verdad(b))
    x, y = num(a), num(b)
    if x is None or y is None:
        x, y = a_texto(a), a_texto(b)
    return {"=": x == y, "!=": x != y, ">": x > y, "<": x < y, ">=": x >= y, "<=": x <= y}[op]


def clave_valor(d):
    ancho = max([len(k) for k in d] + [1])
    return ["  %s: %s" % (k.rjust(ancho), v) for k, v in d.items()]


def imprimir(menu, filas, modo):
    d = TABLAS[menu]
    lineas = []
    if d["banderas"] and modo == "detail":
        lineas.append("Flags: " + ", ".join("%s - %s" % (l, c) for l, c, _ in d["banderas"]) + " ")
    for n, r in enumerate(filas):
        banderas = " ".join(l for l, c, v in d["banderas"] if r.get(c) == v)
        internos = {".id", "comment"} | {b[1] for b in d["banderas"]}
        campos = [c for c in d["columnas"] if r.get(c, "") != "" and c not in internos]
        campos += [c for c in r if c not in d["columnas"] and c not in internos]
        pares = ["%s=%s" % (c, cita(r[c])) for c in campos]
        comentario = r.get("comment", "")
        if modo == "terse":
            todo = pares + (["comment=" + cita(comentario)] if comentario else [])
            lineas.append(("%2d %s %s" % (n, banderas, " ".join(todo))).rstrip())
        else:
            primero = pares[0] if pares else "comment=" + cita(comentario)
            lineas.append("%2d %s %s" % (n, banderas, primero))
            if comentario:
                lineas.append("     ;;; " + comentario)
            lineas.extend("     " + p for p in pares[1:])
            lineas.append("")
    return lineas


# ---------------------------------------------------------------- AirOS (antena Ubiquiti)
def mca_status(eq):
    m = dict(eq.mca)
    m["uptime"] = str(int(time.time() - eq.inicio))
    primera = ["deviceName", "deviceId", "firmwareVersion", "firmwareBuild", "platform", "deviceIp"]
    cabeza = ",".join("%s=%s" % (k, m[k]) for k in primera if k in m)
    return [cabeza] + ["%s=%s" % (k, v) for k, v in m.items() if k not in primera]


# ---------------------------------------------------------------- SSH
class Servidor(paramiko.ServerInterface):
    def __init__(self, args, equipo):
        self.args, self.eq = args, equipo

    def get_allowed_auths(self, username):
        return "password"

    def check_auth_password(self, username, password):
        if username == self.args.usuario and password == self.args.clave:
            return paramiko.AUTH_SUCCESSFUL
        return paramiko.AUTH_FAILED

    def check_channel_request(self, kind, chanid):
        return paramiko.OPEN_SUCCEEDED if kind == "session" else paramiko.OPEN_FAILED_ADMINISTRATIVELY_PROHIBITED

    def check_channel_exec_request(self, canal, comando):
        # Se corre hasta que la respuesta a la petición salió (ver Transporte), para no cerrar antes.
        canal.pendiente = lambda: self.ejecutar(canal, comando.decode("utf-8", "replace"))
        return True

    def ejecutar(self, canal, comando):
        salida, error = self.responder(comando)
        try:
            if salida:
                canal.sendall(("\r\n".join(salida) + "\r\n").encode("utf-8"))
            if error:
                canal.sendall_stderr((error + "\r\n").encode("utf-8"))
            canal.send_exit_status(1 if error else 0)
        finally:
            canal.close()

    def responder(self, comando):
        if self.eq.tipo == "airos":
            if comando.strip() == "mca-status":
                return mca_status(self.eq), ""
            return [], "sh: %s: not found" % comando.strip().split(" ")[0]
        with self.eq.candado:
            it = Interprete(self.eq)
            try:
                it.correr(comando)
                error = ""
            except ErrorRouter as e:
                error = str(e)
            except (KeyError, IndexError, ValueError, TypeError) as e:
                error = "syntax error (%s)" % e
            if it.cambio:
                self.eq.guardar()
            return it.salida, error


def tras_peticion(canal, mensaje):
    paramiko.Channel._handle_request(canal, mensaje)
    pendiente = getattr(canal, "pendiente", None)
    if pendiente:
        canal.pendiente = None
        threading.Thread(target=pendiente, daemon=True).start()


class Transporte(paramiko.Transport):
    _channel_handler_table = dict(paramiko.Transport._channel_handler_table)
    _channel_handler_table[paramiko.common.MSG_CHANNEL_REQUEST] = tras_peticion


def atender(cliente, args, equipo, llave):
    t = Transporte(cliente)
    t.add_server_key(llave)
    try:
        t.start_server(server=Servidor(args, equipo))
        while t.is_active():
            time.sleep(0.5)
    except (paramiko.SSHException, EOFError, OSError):
        pass
    finally:
        t.close()


def main():
    a = argparse.ArgumentParser(description=__doc__)
    a.add_argument("--escucha", default=os.environ.get("MIKROTIK_ESCUCHA", "127.0.0.1:2222"), help="dirección:puerto (127.0.0.0/8)")
    a.add_argument("--usuario", default=os.environ.get("MIKROTIK_USUARIO", "admin"))
    a.add_argument("--clave", default=os.environ.get("MIKROTIK_CLAVE", "admin"))
    a.add_argument("--estado", default=os.environ.get("MIKROTIK_ESTADO", ""), help="archivo JSON del estado (se reescribe)")
    a.add_argument("--tipo", choices=["routeros", "airos"], default="routeros")
    a.add_argument("--llave", default="", help="archivo de la llave del host (se crea si falta)")
    args = a.parse_args()
    host, puerto = args.escucha.rsplit(":", 1)
    if not ipaddress.ip_address(host) in ipaddress.ip_network("127.0.0.0/8"):
        raise SystemExit("sólo se escucha en 127.0.0.0/8")
    if args.llave and os.path.exists(args.llave):
        llave = paramiko.RSAKey(filename=args.llave)
    else:
        llave = paramiko.RSAKey.generate(2048)
        if args.llave:
            llave.write_private_key_file(args.llave)
    equipo = Equipo(args.estado, args.tipo)
    s = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    s.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    s.bind((host, int(puerto)))
    s.listen(20)
    print("mikrotik (%s) escuchando en %s:%s" % (args.tipo, host, puerto), flush=True)
    while True:
        cliente, _ = s.accept()
        threading.Thread(target=atender, args=(cliente, args, equipo, llave), daemon=True).start()


if __name__ == "__main__":
    main()
