#!/usr/bin/env python3
"""Stand-in for the vendor web sites (www.adobe.com, fpdownload.macromedia.com, www.java.com,
javadl.sun.com), which can't be reached here: a small local HTTPS proxy. The programs reach it
through http_proxy. It answers CONNECT, ends TLS itself with a certificate for the asked host,
signed by its own CA, and serves the file SITES/<host>/<path> ("index.html" for a path that ends
in "/"), or 404. Each request is appended to $STUB_LOG.

Usage: proxy.py SITES STATE -- makes its CA in STATE/ca.crt unless it is there, then prints its port."""
import os, socket, ssl, subprocess, sys, threading

sites, state = sys.argv[1], sys.argv[2]
contexts, lock = {}, threading.Lock()


def openssl(*args):
    subprocess.run(('openssl',) + args, check=True, capture_output=True, cwd=state)


def context(host):
    with lock:
        if host not in contexts:
            with open(os.path.join(state, host + '.ext'), 'w') as f:
                f.write('subjectAltName=DNS:' + host)
            openssl('req', '-new', '-key', 'host.key', '-subj', '/CN=' + host, '-out', host + '.csr')
            openssl('x509', '-req', '-in', host + '.csr', '-CA', 'ca.crt', '-CAkey', 'ca.key', '-CAcreateserial',
                    '-days', '30', '-extfile', host + '.ext', '-out', host + '.crt')
            contexts[host] = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
            contexts[host].load_cert_chain(os.path.join(state, host + '.crt'), os.path.join(state, 'host.key'))
        return contexts[host]


def request_line(conn):
    data = b''
    while b'\r\n\r\n' not in data:
        chunk = conn.recv(4096)
        if not chunk:
            raise ConnectionError('closed')
        data += chunk
    return data.split(b'\r\n')[0].decode().split(' ')


def serve(conn):
    with conn:
        host = request_line(conn)[1].split(':')[0]
        conn.sendall(b'HTTP/1.1 200 Connection established\r\n\r\n')
        with context(host).wrap_socket(conn, server_side=True) as tls:
            method, path, _ = request_line(tls)
            name = os.path.join(sites, host, path.lstrip('/') + ('index.html' if path.endswith('/') else ''))
            found = os.path.isfile(name)
            body = open(name, 'rb').read() if found else b'Not found'
            with open(os.environ['STUB_LOG'], 'a') as log:
                log.write('%s https://%s%s %d\n' % (method, host, path, 200 if found else 404))
            tls.sendall(b'HTTP/1.1 %s\r\nContent-Length: %d\r\nConnection: close\r\n\r\n'
                        % (b'200 OK' if found else b'404 Not Found', len(body)) + body)


if not os.path.exists(os.path.join(state, 'ca.crt')):
    openssl('req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-days', '3650', '-subj', '/CN=Stand-in CA %d' % os.getpid(),
            '-keyout', 'ca.key', '-out', 'ca.crt')
    openssl('genrsa', '-out', 'host.key', '2048')
server = socket.create_server(('127.0.0.1', 0))
print(server.getsockname()[1], flush=True)
while True:
    threading.Thread(target=serve, args=(server.accept()[0],), daemon=True).start()
