"""A real FTP server (Debian's python3-pyftpdlib) for the FTP tests: one user with a folder of its
own, on 127.0.0.1 at a free port, which it writes to the file named by its last argument."""
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer

user, password, folder, port_file = sys.argv[1:5]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, folder, perm="elradfmw")
FTPHandler.authorizer = authorizer
server = FTPServer(("127.0.0.1", 0), FTPHandler)
with open(port_file, "w") as f:
    f.write(str(server.address[1]))
server.serve_forever()
