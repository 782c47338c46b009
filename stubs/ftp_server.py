#!/usr/bin/env python3
# Stand-in for MediaSync's FTP server: serves the folder given (stubs/ftp by default, which
# holds public_html/audio) on 127.0.0.1, port 2121 unless given, with the user and password
# that Form1 holds; its LIST starts with a "total" line, as ls -l does. Run with Debian's python3
# and python3-pyftpdlib.
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.filesystems import AbstractedFS
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class FileSystem(AbstractedFS):
    def format_list(self, basedir, listing, ignore_err=True):
        # LIST starts with the "total" line of 1K blocks that /bin/ls -l prints.
        blocks = sum(self.lstat(os.path.join(basedir, name)).st_blocks // 2 for name in listing)
        yield ("total %d\r\n" % blocks).encode()
        yield from super().format_list(basedir, listing, ignore_err)


class Handler(FTPHandler):
    def ftp_SIZE(self, path):
        # Mono's FtpWebRequest sends SIZE without switching to binary, and pyftpdlib refuses SIZE
        # in ASCII mode: answer it with the size of the stored file.
        saved, self._current_type = self._current_type, "i"
        try:
            return super().ftp_SIZE(path)
        finally:
            self._current_type = saved


root = sys.argv[1] if len(sys.argv) > 1 else os.path.join(os.path.dirname(os.path.abspath(__file__)), "ftp")
port = int(sys.argv[2]) if len(sys.argv) > 2 else 2121
Handler.abstracted_fs = FileSystem
Handler.authorizer = DummyAuthorizer()
Handler.authorizer.add_user("YOUR_FTP_USER", "YOUR_FTP_PASSWORD", root)
FTPServer(("127.0.0.1", port), Handler).serve_forever()
