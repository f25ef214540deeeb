# Stand-in for the FTP site ftp.updates.example: one user, explicit TLS required on the login and
# the files, over Debian's python3-pyftpdlib. Arguments: root certificate key user password.
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer

root, cert, key, user, password = sys.argv[1:6]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, root, perm="elradfmw")
handler = TLS_FTPHandler
handler.authorizer = authorizer
handler.certfile, handler.keyfile = cert, key
handler.tls_control_required = handler.tls_data_required = True
FTPServer(("127.0.0.1", 21), handler).serve_forever()
