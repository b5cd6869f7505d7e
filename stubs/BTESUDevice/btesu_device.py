#!/usr/bin/python3
"""Stand-in for a BTESU device on the network: its FTP server (Debian's python3-pyftpdlib).

    btesu_device.py PORT FOLDER USER:PASSWORD [USER:PASSWORD ...]

Serves FOLDER on 127.0.0.1:PORT, the device's storage: conf.zip (its configuration), the extras
(<dir>.xtz) and info.xml (its description); every user given may read and write it, as the
device's users for upload, download and firmware update do. Prints "ready" once it listens.
"""
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


def main():
    port, folder = int(sys.argv[1]), sys.argv[2]
    authorizer = DummyAuthorizer()
    for pair in sys.argv[3:]:
        user, password = pair.split(":", 1)
        authorizer.add_user(user, password, folder, perm="elradfmw")
    handler = FTPHandler
    handler.authorizer = authorizer
    server = FTPServer(("127.0.0.1", port), handler)
    print("ready", flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
