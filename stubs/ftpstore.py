# Stand-in for the hospital's FTP store, an IIS FTP site: pyftpdlib serves the folder given as the
# argument on 127.0.0.1:2121 to user claims, password claims. As IIS does, it answers a folder asked
# for under one that is missing with "550 The system cannot find the path specified."
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class StoreHandler(FTPHandler):
    def ftp_MKD(self, path):
        if not os.path.isdir(os.path.dirname(path)):
            self.respond('550 The system cannot find the path specified.')
            return None
        return super().ftp_MKD(path)


StoreHandler.authorizer = DummyAuthorizer()
StoreHandler.authorizer.add_user('claims', 'claims', sys.argv[1], perm='elradfmwMT')
FTPServer(('127.0.0.1', 2121), StoreHandler).serve_forever()
