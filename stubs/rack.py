#!/usr/bin/python3
# Stand-in for the rack server (photo service on :8080 and receipt reader on :8098), used when
# running/testing here; not part of the program. Files go to a folder; the database is the program's.
import base64, email.parser, email.policy, hashlib, json, os, re, subprocess, tempfile, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
import pymysql

ESCUCHA = os.environ.get("RACK_ESCUCHA", "127.0.0.1")
PUERTO = int(os.environ.get("RACK_PUERTO", "8080"))
PUERTO_LECTOR = int(os.environ.get("LECTOR_PUERTO", "8098"))
CARPETA = os.environ.get("RACK_CARPETA", "/tmp/wisp-rack/fotos")
BD = dict(host=os.environ.get("WISP_BD_HOST", "127.0.0.1"), port=int(os.environ.get("WISP_BD_PUERTO", "3306")),
          user=os.environ.get("WISP_BD_USUARIO", "wisp"), password=os.environ.get("WISP_BD_CLAVE", "wisp"),
          database=os.environ.get("WISP_BD", "wisp_op"), charset="utf8mb4", autocommit=True)

BANCOS = [("citibanamex", "Banamex"), ("banamex", "Banamex"), ("bbva", "BBVA"), ("bancomer", "BBVA"),
          ("santander", "Santander"), ("banorte", "Banorte"), ("hsbc", "HSBC"), ("scotiabank", "Scotiabank"),
          ("azteca", "Banco Azteca"), ("bancoppel", "BanCoppel"), ("inbursa", "Inbursa"), ("banregio", "Banregio"),
          ("afirme", "Afirme"), ("bajio", "BanBajío"), ("bajío", "BanBajío"), ("mercado pago", "Mercado Pago"),
          ("spin", "Spin by OXXO"), ("oxxo", "OXXO"), ("hey banco", "Hey Banco"), ("nu mexico", "Nu"), ("stp", "STP")]


def conectar():
    return pymysql.connect(**BD)


def consulta(sql, *valores):
    with conectar() as cn, cn.cursor() as c:
        c.execute(sql, valores)
        return c.fetchall()


def ejecutar(sql, *valores):
    with conectar() as cn, cn.cursor() as c:
        c.execute(sql, valores)
        return c.rowcount, c.lastrowid


class Manejador(BaseHTTPRequestHandler):
    lector = False
    protocol_version = "HTTP/1.1"  # contesta "100 Continue", que el cliente de .NET espera antes de mandar el cuerpo

    def responder(self, codigo, datos, tipo="application/json; charset=utf-8"):
        cuerpo = datos if isinstance(datos, bytes) else json.dumps(datos, ensure_ascii=False).encode("utf-8")
        self.send_response(codigo)
        self.send_header("Content-Type", tipo)
        self.send_header("Content-Length", str(len(cuerpo)))
        self.send_header("Connection", "close")
        self.close_connection = True
        if codigo == 401:
            self.send_header("WWW-Authenticate", 'Basic realm="wisp"')
        self.end_headers()
        self.wfile.write(cuerpo)

    def usuario(self):
        """El usuario de la credencial Basic si es un usuario del sistema; None si no."""
        cabecera = self.headers.get("Authorization", "")
        if not cabecera.startswith("Basic "):
            return None
        try:
            usuario, clave = base64.b64decode(cabecera[6:]).decode("utf-8").split(":", 1)
        except (ValueError, UnicodeDecodeError):
            return None
        huella = hashlib.sha256(clave.encode("utf-8")).hexdigest()
        filas = consulta("SELECT id FROM usuarios WHERE usuario = %s AND password_hash = %s LIMIT 1", usuario, huella)
        return usuario if filas else None

    def formulario(self):
        """multipart/form-data -> {campo: (nombre de archivo, bytes)}"""
        cuerpo = self.rfile.read(int(self.headers.get("Content-Length", "0")))
        cabecera = ("Content-Type: %s\r\n\r\n" % self.headers.get("Content-Type", "")).encode("latin-1")
        mensaje = email.parser.BytesParser(policy=email.policy.HTTP).parsebytes(cabecera + cuerpo)
        if not mensaje.is_multipart():
            raise ValueError("se esperaba multipart/form-data")
        return {p.get_param("name", header="content-disposition"): (p.get_filename() or "", p.get_payload(decode=True) or b"")
                for p in mensaje.iter_parts()}

    def guardar(self, parte):
        nombre_original, datos = parte
        if not datos:
            raise ValueError("la imagen llegó vacía")
        huella = hashlib.sha256(datos).hexdigest()
        ext = os.path.splitext(nombre_original)[1].lower().replace(".jpeg", ".jpg") or ".jpg"
        nombre = huella + ext
        os.makedirs(CARPETA, exist_ok=True)
        with open(os.path.join(CARPETA, nombre), "wb") as f:
            f.write(datos)
        return nombre, huella, len(datos)

    def do_GET(self):
        if self.lector:
            if self.path == "/salud":
                return self.responder(200, {"ok": True})
            return self.responder(404, {"error": "no existe"})
        try:
            if not self.usuario():
                return self.responder(401, {"error": "usuario o contraseña no válidos"})
        except pymysql.MySQLError as e:
            return self.responder(503, {"error": "sin base de datos: %s" % e})
        if self.path.startswith("/foto/"):
            nombre = os.path.basename(self.path[6:].split("?")[0])
            ruta = os.path.join(CARPETA, nombre)
            if nombre and os.path.isfile(ruta):
                tipo = {".png": "image/png", ".gif": "image/gif", ".bmp": "image/bmp"}.get(os.path.splitext(nombre)[1], "image/jpeg")
                with open(ruta, "rb") as f:
                    return self.responder(200, f.read(), tipo)
        return self.responder(404, {"error": "no existe"})

    def do_POST(self):
        try:
            quien = self.usuario()
        except pymysql.MySQLError as e:
            return self.responder(503, {"error": "sin base de datos: %s" % e})
        if not quien:
            return self.responder(401, {"error": "usuario o contraseña no válidos"})
        try:
            f = self.formulario()
            if self.lector and self.path == "/leer":
                return self.responder(200, leer_recibo(f["imagen"][1], f["imagen"][0]))
            if not self.lector and self.path == "/api/comprobante":
                referencia = int(f["referencia"][1].decode("utf-8").strip())
                nombre, _, _ = self.guardar(f["imagen"])
                cambiados, _ = ejecutar("UPDATE pago_referencia SET comprobante = %s, comprobante_subido = NOW(), "
                                        "comprobante_por = %s WHERE id = %s", nombre, quien, referencia)
                if not cambiados and not consulta("SELECT id FROM pago_referencia WHERE id = %s", referencia):
                    return self.responder(404, {"error": "No existe la referencia de pago %d." % referencia})
                return self.responder(200, {"ok": True, "archivo": nombre})
            if not self.lector and self.path == "/api/foto":
                codigo = f["codigo"][1].decode("utf-8").strip()
                pieza = consulta("SELECT id FROM inventarios WHERE codigo = %s", codigo)
                if not pieza:
                    return self.responder(404, {"error": "No existe el artículo %s en el inventario." % codigo})
                nombre, huella, tamano = self.guardar(f["foto"])
                ejecutar("INSERT INTO inventario_foto (inventario_id, archivo, sha256, bytes, principal, subida_por) "
                         "VALUES (%s, %s, %s, %s, 1, %s) ON DUPLICATE KEY UPDATE inventario_id = VALUES(inventario_id), "
                         "principal = 1, subida_por = VALUES(subida_por)", pieza[0][0], nombre, huella, tamano, quien)
                foto_id = consulta("SELECT id FROM inventario_foto WHERE archivo = %s", nombre)[0][0]
                ejecutar("UPDATE inventario_foto SET principal = 0 WHERE inventario_id = %s AND id <> %s", pieza[0][0], foto_id)
                ejecutar("UPDATE inventarios SET foto_id = %s WHERE id = %s", foto_id, pieza[0][0])
                return self.responder(200, {"ok": True, "archivo": nombre})
        except (KeyError, ValueError) as e:
            return self.responder(400, {"error": "petición incompleta: %s" % e})
        except pymysql.MySQLError as e:
            return self.responder(500, {"error": "la base de datos no aceptó el cambio: %s" % e})
        return self.responder(404, {"error": "no existe"})


# ---------------------------------------------------------------- lector de recibos (tesseract)
def idiomas():
    try:
        salida = subprocess.run(["tesseract", "--list-langs"], capture_output=True, text=True).stdout
    except OSError:
        return "eng"
    return "spa+eng" if "spa" in salida.split() else "eng"


IDIOMAS = idiomas()


def leer_recibo(datos, nombre):
    res = {"leyo": False, "banco": "", "folio": "", "clave_se_llama": "", "monto": 0, "cuenta_destino": "",
           "cuadra": None, "cuenta_alias": "", "en_tienda": False, "resumen": "", "aviso": ""}
    with tempfile.TemporaryDirectory() as d:
        ruta = os.path.join(d, "recibo" + (os.path.splitext(nombre)[1] or ".jpg"))
        with open(ruta, "wb") as f:
            f.write(datos)
        p = subprocess.run(["tesseract", ruta, "stdout", "-l", IDIOMAS], capture_output=True, text=True)
    texto = p.stdout
    if p.returncode != 0 or not texto.strip():
        res["aviso"] = "no se pudo leer la imagen (%s)" % (p.stderr.strip().splitlines() or ["sin texto"])[-1]
        return res
    bajo = texto.lower()
    res["banco"] = next((canon for clave, canon in BANCOS if re.search(r"\b" + re.escape(clave) + r"\b", bajo)), "")
    m = re.search(r"(clave de rastreo|folio|n[uú]mero de operaci[oó]n|referencia|autorizaci[oó]n)\W*([A-Z0-9][A-Z0-9-]{3,})",
                  texto, re.I)
    res["folio"] = m.group(2) if m else ""
    m = re.search(r"(?:importe|monto|total|cantidad)[^\d$\n]*\$?\s*([\d,]+\.\d{2})", texto, re.I) or \
        re.search(r"\$\s*([\d,]+\.\d{2})", texto)
    if m:
        res["monto"] = float(m.group(1).replace(",", ""))
    m = re.findall(r"(?:cuenta|clabe|tarjeta|destino)[^\n\d*•]*([*•xX\d][\d *•xX-]*\d)", texto, re.I)
    res["cuenta_destino"] = m[-1].replace(" ", "") if m else ""
    m = re.search(r"(concepto|motivo|descripci[oó]n)\W*(.+)", texto, re.I)
    res["clave_se_llama"] = m.group(2).strip() if m else ""
    res["en_tienda"] = re.search(r"oxxo|7-eleven|tienda|dep[oó]sito en efectivo", bajo) is not None
    digitos = re.sub(r"\D", "", res["cuenta_destino"])[-4:]
    if digitos:
        try:
            cuentas = consulta("SELECT alias, activa FROM cuenta_casa WHERE terminacion = %s ORDER BY activa DESC", digitos)
            if cuentas:
                res["cuenta_alias"], res["cuadra"] = cuentas[0][0], bool(cuentas[0][1])
            elif consulta("SELECT COUNT(*) FROM cuenta_casa")[0][0] > 0:
                res["cuadra"] = False
        except pymysql.MySQLError:
            pass
    res["leyo"] = bool(res["folio"] or res["monto"])
    partes = [res["banco"], res["folio"] and "folio " + res["folio"], res["monto"] and "$%.2f" % res["monto"],
              res["cuenta_destino"] and "a " + res["cuenta_destino"] + (" (%s)" % res["cuenta_alias"] if res["cuenta_alias"] else ""),
              res["clave_se_llama"] and "concepto: " + res["clave_se_llama"]]
    res["resumen"] = " · ".join(x for x in partes if x)
    if not res["leyo"]:
        res["aviso"] = "no se encontró folio ni importe en el comprobante"
    return res


class Lector(Manejador):
    lector = True


def main():
    servidores = [ThreadingHTTPServer((ESCUCHA, PUERTO), Manejador), ThreadingHTTPServer((ESCUCHA, PUERTO_LECTOR), Lector)]
    for s in servidores[1:]:
        threading.Thread(target=s.serve_forever, daemon=True).start()
    print("rack en %s:%d, lector en %s:%d, fotos en %s, base %s" % (ESCUCHA, PUERTO, ESCUCHA, PUERTO_LECTOR, CARPETA, BD["database"]), flush=True)
    servidores[0].serve_forever()


if __name__ == "__main__":
    main()
