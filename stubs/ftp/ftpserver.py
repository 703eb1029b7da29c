#!/usr/bin/python3
# The update server used here: Debian's python3-pyftpdlib (a real FTP server) serving a folder on
# 127.0.0.1:8777 to the user Autoupdate. The code carries placeholder passwords, so any password
# is taken for that user; other users are refused.
# Usage: /usr/bin/python3 stubs/ftp/ftpserver.py FOLDER [PORT]
import logging
import sys
from pyftpdlib.authorizers import DummyAuthorizer, AuthenticationFailed
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class AnyPasswordAuthorizer(DummyAuthorizer):
    def validate_authentication(self, username, password, handler):
        if not self.has_user(username):
            raise AuthenticationFailed("Authentication failed.")


logging.basicConfig(level=logging.WARNING)
authorizer = AnyPasswordAuthorizer()
authorizer.add_user("Autoupdate", "", sys.argv[1], perm="elr")
FTPHandler.authorizer = authorizer
FTPServer(("127.0.0.1", int(sys.argv[2]) if len(sys.argv) > 2 else 8777), FTPHandler).serve_forever()
