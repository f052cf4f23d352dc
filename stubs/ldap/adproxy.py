#!/usr/bin/env python3
# Part of the Active Directory stand-in (start.sh starts it, stop.sh stops it): listens on
# 127.0.0.1:PORT in front of slapd and passes the LDAP traffic through unchanged, save three
# things slapd does otherwise than Active Directory:
# - the name of a simple bind: AD takes DOMAIN\name, a bare sAMAccountName or a
#   userPrincipalName as well as a DN, slapd a DN only. Such a name (the part after the last
#   backslash) is looked up anonymously and replaced by the DN of the one entry it finds; a
#   name that finds none, or several, goes on as it is and slapd refuses it.
# - DNs held in attributes (member, memberOf, manager, ...) of search results: slapd writes
#   those it stored through LDAP with lower-case types (cn=...,ou=...), AD with capitals
#   (CN=...,OU=...), as the sample directory has them, and slapd escapes a comma in a value
#   as \2C, AD as \,. They are handed out as AD writes them.
# - distinguishedName: AD keeps it on every entry, always the entry's DN; slapd has only what
#   was written (nothing on entries made through LDAP, the old DN after a move). A search that
#   asks for it, or for all attributes, gets the entry's DN there.
#
#   adproxy.py PORT SLAPD_SOCKET SUFFIX PIDFILE
# slapd listens on the ldapi socket SLAPD_SOCKET; PIDFILE is written once PORT is listened on.
import base64
import os
import socket
import subprocess
import sys
import threading
import urllib.parse

DN_VALUED = {"member", "memberof", "directreports", "manager", "distinguishedname", "managedby",
             "managedobjects", "seealso", "secretary", "assistant", "owner"}


def header(buf, pos):
    """(tag, start, end) of the BER element at pos, or None while buf holds only part of its header."""
    if len(buf) < pos + 2:
        return None
    length = buf[pos + 1]
    start = pos + 2
    if length & 0x80:
        count = length & 0x7F
        if len(buf) < start + count:
            return None
        length = int.from_bytes(buf[start:start + count], "big")
        start += count
    return buf[pos], start, start + length


def element(tag, content):
    n = len(content)
    if n < 0x80:
        return bytes([tag, n]) + content
    size = n.to_bytes((n.bit_length() + 7) // 8, "big")
    return bytes([tag, 0x80 | len(size)]) + size + content


def lookup(name):
    name = name[name.rfind("\\") + 1:]
    attribute = "userPrincipalName" if "@" in name else "sAMAccountName"
    value = "".join("\\%02x" % ord(c) if c in "\\*()\0" else c for c in name)
    out = subprocess.run(["ldapsearch", "-x", "-LLL", "-o", "ldif-wrap=no", "-H", SLAPD_URL, "-b", SUFFIX,
                          "(%s=%s)" % (attribute, value), "1.1"], capture_output=True).stdout.decode()
    dns = [base64.b64decode(line[4:]).decode() if line.startswith("dn:: ") else line[4:]
           for line in out.splitlines() if line.startswith("dn:")]
    return dns[0] if len(dns) == 1 else None


def ad_style(dn):
    """The DN with its attribute types in capitals and a special character that slapd escapes
    in hex (\\2C) escaped as AD does (\\,); the rest of the values as they are."""
    out, in_type, i = [], True, 0
    while i < len(dn):
        c = dn[i]
        if in_type:
            in_type = c != "="
            out.append(c.upper())
        elif c == "\\" and dn[i + 1:i + 3].upper() in ("2C", "2B", "22", "5C", "3C", "3E", "3B", "3D"):
            out.append("\\" + chr(int(dn[i + 1:i + 3], 16)))
            i += 2
        elif c == "\\":
            out.append(dn[i:i + 2])
            i += 1
        else:
            in_type = c in ",+"
            out.append(c)
        i += 1
    return "".join(out)


def parts(msg):
    """start and end of the message's content, its messageID and end, and its operation."""
    _, start, end = header(msg, 0)
    _, id_start, id_end = header(msg, start)
    tag, op_start, op_end = header(msg, id_end)
    return start, end, int.from_bytes(msg[id_start:id_end], "big"), id_end, tag, op_start, op_end


def children(msg, pos, end):
    """(tag, start, end) of each BER element from pos to end."""
    while pos < end:
        tag, start, stop = header(msg, pos)
        yield tag, start, stop
        pos = stop


def client_message(msg, asked):
    """The message, a simple bind's name that is no DN replaced by the DN it names; notes in
    asked the attributes each search asks for."""
    start, end, msg_id, id_end, tag, op_start, op_end = parts(msg)
    if tag == 0x63:
        fields = list(children(msg, op_start, op_end))
        if not msg[fields[5][1]:fields[5][2]].strip(b"\0"):          # not typesOnly
            asked[msg_id] = {msg[s:e].decode("utf-8", "replace").lower()
                             for _, s, e in children(msg, fields[7][1], fields[7][2])}
    if tag != 0x60:
        return msg
    _, _, version_end = header(msg, op_start)
    _, name_start, name_end = header(msg, version_end)
    name = msg[name_start:name_end].decode("utf-8", "replace")
    if name_end >= op_end or msg[name_end] != 0x80 or "=" in name or not name:
        return msg                                    # not a simple bind, a DN already, or anonymous
    dn = lookup(name)
    if dn is None:
        return msg
    op = element(0x60, msg[op_start:version_end] + element(0x04, dn.encode()) + msg[name_end:op_end])
    return element(0x30, msg[start:id_end] + op + msg[op_end:end])


def server_message(msg, asked):
    """The message, a search result entry's DN-valued attributes written as AD does and its
    distinguishedName the entry's DN where the search asked for it."""
    start, end, msg_id, id_end, tag, op_start, op_end = parts(msg)
    if tag == 0x65:                                   # SearchResultDone
        asked.pop(msg_id, None)
    if tag != 0x64:
        return msg
    _, name_start, name_end = header(msg, op_start)
    names = asked.get(msg_id, {"1.1"})
    with_dn = not names or "*" in names or "distinguishedname" in names
    _, pos, attrs_end = header(msg, name_end)
    attrs = []
    while pos < attrs_end:
        _, attr_start, attr_end = header(msg, pos)
        _, type_start, type_end = header(msg, attr_start)
        name = msg[type_start:type_end].decode("utf-8", "replace").lower()
        if name == "distinguishedname" and with_dn:
            pass
        elif name in DN_VALUED:
            _, value, values_end = header(msg, type_end)
            values = []
            while value < values_end:
                _, value_start, value_end = header(msg, value)
                values.append(element(0x04, ad_style(msg[value_start:value_end].decode("utf-8")).encode("utf-8")))
                value = value_end
            attrs.append(element(0x30, msg[attr_start:type_end] + element(0x31, b"".join(values))))
        else:
            attrs.append(msg[pos:attr_end])
        pos = attr_end
    if with_dn:
        dn = ad_style(msg[name_start:name_end].decode("utf-8")).encode("utf-8")
        attrs.append(element(0x30, element(0x04, b"distinguishedName") + element(0x31, element(0x04, dn))))
    op = element(0x64, msg[op_start:name_end] + element(0x30, b"".join(attrs)))
    return element(0x30, msg[start:id_end] + op + msg[op_end:end])


def close(*socks):
    for s in socks:
        try:
            s.shutdown(socket.SHUT_RDWR)
        except OSError:
            pass
        s.close()


def pump(source, target, rewrite, asked):
    """Passes whole LDAP messages from source to target, each through rewrite."""
    buf = b""
    try:
        while True:
            data = source.recv(65536)
            if not data:
                break
            buf += data
            while True:
                h = header(buf, 0)
                if h is None or len(buf) < h[2]:
                    break
                msg, buf = buf[:h[2]], buf[h[2]:]
                try:
                    msg = rewrite(msg, asked)
                except Exception as e:
                    print("adproxy: message passed on unchanged:", repr(e), file=sys.stderr, flush=True)
                target.sendall(msg)
    except OSError:
        pass
    finally:
        close(source, target)


def main():
    listener = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    listener.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    listener.bind(("127.0.0.1", PORT))
    listener.listen(64)
    with open(PIDFILE, "w") as f:
        f.write("%d\n" % os.getpid())
    while True:
        client, _ = listener.accept()
        server = socket.socket(socket.AF_UNIX, socket.SOCK_STREAM)
        try:
            server.connect(SLAPD_SOCKET)
        except OSError:
            close(client, server)
            continue
        asked = {}      # messageID of each search on this connection: the attributes it asks for
        threading.Thread(target=pump, args=(client, server, client_message, asked), daemon=True).start()
        threading.Thread(target=pump, args=(server, client, server_message, asked), daemon=True).start()


PORT, SLAPD_SOCKET, SUFFIX, PIDFILE = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]
SLAPD_URL = "ldapi://" + urllib.parse.quote(SLAPD_SOCKET, safe="")
main()
