# Stand-in for the web site www.updates.example: serves a folder over HTTPS on 127.0.0.1:443.
# Arguments: folder certificate key.
import functools, http.server, ssl, sys

folder, cert, key = sys.argv[1:4]
server = http.server.ThreadingHTTPServer(
    ("127.0.0.1", 443), functools.partial(http.server.SimpleHTTPRequestHandler, directory=folder))
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(cert, key)
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
