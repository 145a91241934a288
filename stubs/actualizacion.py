#!/usr/bin/python3
# Stand-in for the update portal (manifest /api/actualizacion/{producto} and the installer download), used
# when running/testing here; not part of the program. The SHA-256 is computed at start from the file it serves.
import datetime, hashlib, json, os, sys
from http.server import BaseHTTPRequestHandler, HTTPServer

ESCUCHA = os.environ.get("ACTUALIZACION_ESCUCHA", "127.0.0.1")
PUERTO = int(os.environ.get("ACTUALIZACION_PUERTO", "8097"))
PRODUCTO = os.environ.get("ACTUALIZACION_PRODUCTO", "Wisp")
VERSION = os.environ.get("ACTUALIZACION_VERSION", "16.9")
ARCHIVO = os.environ.get("ACTUALIZACION_ARCHIVO", "")


def main():
    if not ARCHIVO or not os.path.isfile(ARCHIVO):
        sys.exit("falta ACTUALIZACION_ARCHIVO: el instalador que se publica")
    with open(ARCHIVO, "rb") as f:
        contenido = f.read()
    nombre = "%s-%s-setup.exe" % (PRODUCTO, VERSION)
    manifiesto = {
        "version": VERSION,
        "titulo": "Versión %s" % VERSION,
        "notas": os.environ.get("ACTUALIZACION_NOTAS", "Instalador publicado por el portal de prueba."),
        "url": "http://%s:%d/descargas/%s" % (ESCUCHA, PUERTO, nombre),
        "sha256": hashlib.sha256(contenido).hexdigest(),
        "tamano_bytes": len(contenido),
        "publicada_en": datetime.datetime.fromtimestamp(os.path.getmtime(ARCHIVO)).strftime("%Y-%m-%d %H:%M"),
    }

    class Manejador(BaseHTTPRequestHandler):
        def do_GET(self):
            ruta = self.path.split("?")[0]
            if ruta == "/api/actualizacion/" + PRODUCTO:
                cuerpo, tipo = json.dumps(manifiesto, ensure_ascii=False).encode("utf-8"), "application/json; charset=utf-8"
            elif ruta == "/descargas/" + nombre:
                cuerpo, tipo = contenido, "application/octet-stream"
            else:
                self.send_error(404, "no hay nada publicado")
                return
            self.send_response(200)
            self.send_header("Content-Type", tipo)
            self.send_header("Content-Length", str(len(cuerpo)))
            self.end_headers()
            self.wfile.write(cuerpo)

    print("portal de actualizaciones en http://%s:%d/api/actualizacion/%s -> %s %s" %
          (ESCUCHA, PUERTO, PRODUCTO, VERSION, manifiesto["sha256"]), flush=True)
    HTTPServer((ESCUCHA, PUERTO), Manejador).serve_forever()


if __name__ == "__main__":
    main()
