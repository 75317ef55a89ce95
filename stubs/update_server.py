"""Stand-in for the update server at pcsweeper.example: a static HTTPS server on port 443.

Usage: update_server.py STATE_DIR BUILD [--no-numbered]
Serves files/software/pcsweeper.zip, a zip holding the build marker PCSweeper_Build_<BUILD>.txt,
and, unless --no-numbered, the same zip as files/software/pcsweeper<BUILD>.zip. STATE_DIR holds
cert.pem and key.pem (made by stubs/update-server) and the files served.
"""
import functools
import http.server
import io
import os
import shutil
import ssl
import sys
import zipfile


def main():
    state, build = sys.argv[1], int(sys.argv[2])
    root = os.path.join(state, "www")
    software = os.path.join(root, "files", "software")
    shutil.rmtree(root, ignore_errors=True)
    os.makedirs(software)
    data = io.BytesIO()
    with zipfile.ZipFile(data, "w") as z:
        z.writestr(f"PCSweeper_Build_{build}.txt", f"{build}\n")
    names = ["pcsweeper.zip"] + ([] if "--no-numbered" in sys.argv else [f"pcsweeper{build}.zip"])
    for name in names:
        with open(os.path.join(software, name), "wb") as f:
            f.write(data.getvalue())
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(os.path.join(state, "cert.pem"), os.path.join(state, "key.pem"))
    handler = functools.partial(http.server.SimpleHTTPRequestHandler, directory=root)
    server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), handler)
    server.socket = context.wrap_socket(server.socket, server_side=True)
    print(f"serving build {build}: " + ", ".join(names), flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
