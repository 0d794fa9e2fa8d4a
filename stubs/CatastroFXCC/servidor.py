# Stand-in for the Catastro download service (Sede Electronica: Cartografia/FXCC/DescargaFXCC.aspx
# and Cartografia/GeneraFXCU1.aspx), which the chkPG option (validarFXCU1.compruebaPlantasBD) and
# modFXCC.descargaFXCCDeLaSede call at the address held by the setting DireccionSede. A small HTTP
# server on 127.0.0.1 that answers either page with a ZIP of CARPETA/<refcat>/ (entries
# <refcat>/<file>), or 404 when there is no such folder. It does not check the key (clave).
#   python3 servidor.py CARPETA [PUERTO]     (PUERTO 0 or none: a free port)
# Prints "PUERTO <n>" once it listens.
import http.server, io, os, sys, urllib.parse, zipfile

CARPETA = sys.argv[1]


class Sede(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        url = urllib.parse.urlparse(self.path)
        ref = urllib.parse.parse_qs(url.query).get("refcat", [""])[0]
        origen = os.path.join(CARPETA, os.path.basename(ref))
        if not url.path.endswith(("/DescargaFXCC.aspx", "/GeneraFXCU1.aspx")) or not ref or not os.path.isdir(origen):
            self.send_error(404)
            return
        datos = io.BytesIO()
        with zipfile.ZipFile(datos, "w", zipfile.ZIP_DEFLATED) as z:
            for f in sorted(os.listdir(origen)):
                z.write(os.path.join(origen, f), ref + "/" + f)
        self.send_response(200)
        self.send_header("Content-Type", "application/zip")
        self.send_header("Content-Length", str(datos.tell()))
        self.end_headers()
        self.wfile.write(datos.getvalue())

    def log_message(self, *args):
        pass


servidor = http.server.HTTPServer(("127.0.0.1", int(sys.argv[2]) if len(sys.argv) > 2 else 0), Sede)
print("PUERTO", servidor.server_address[1], flush=True)
servidor.serve_forever()
