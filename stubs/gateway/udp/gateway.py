#!/usr/bin/env python3
"""Stand-in for the LoRa gateway's UDP side (for 011 LoRaDataCollectorService): sends the packets given to it to
the collector and prints what comes back (acknowledgements, back-channel downlinks).

  gateway.py [--to 127.0.0.1:11100] [--bind 127.0.0.2:0] [--wait 2] PACKET ...

PACKET is hex (e.g. 0012...) or KIND:key=value,... built in the layouts MessageParser decodes:
  report:node,reading,seq,rssi                    legacy 0x12        ext:node,reading,seq,battery,temp,rssi  0x14
  wtr:node,reading,reading2,seq,rssi              legacy 0x18        wtrext:...,battery,temp                  0x19
  ht:node,reading,seq,rssi                        legacy 0x22        htext:node,reading,seq,battery,temp,rssi 0x24
  eng:dev=talvitra|wtr|humidity,report=data|health|error,node,value=1.5[/2.5 per WTR channel],units,battery,error,seq,rssi
  modbus:node,values=1/2/3,float=0|1,rssi         0x11 (float packets are longer than 40 bytes)
  image:node,number,raster,size,status,first,frag,rssi,addr   0x10 start + continue fragments of a size-byte image
        (file=PATH: the raster of a P5 PGM as the image, raster = its width, first/frag 190/198 as 001 expects)
The gateway sends from --bind, the address the node table (NodeSettings.IPAddress) names; the collector sends
downlinks to that address at its own UDPPort, which this machine can't bind twice, so (as root) a raw socket shows
every UDP datagram to that address.
"""
import re, socket, struct, sys, time

def node3(n):   # legacy layout: high, middle, low byte
    return [(n >> 16) & 0xFF, (n >> 8) & 0xFF, n & 0xFF]

def node_eng(n):  # ENG and odometer layout: low, high, middle byte
    return [n & 0xFF, (n >> 16) & 0xFF, (n >> 8) & 0xFF]

def b(v):
    return int(v) & 0xFF

def build(kind, a):
    g = lambda k, d=0: a.get(k, d)
    n, seq, rssi = int(g('node')), b(g('seq', 1)), b(g('rssi', -60))
    r = int(float(g('reading', 0)))
    if kind == 'report':
        return [[0, 0x12, 0, (r >> 8) & 0xFF, r & 0xFF, seq, rssi, 0] + node3(n)]
    if kind == 'ext':
        return [[0, 0x14, 0, (r >> 8) & 0xFF, r & 0xFF, seq, b(g('battery', 90)), b(g('temp', 20)), rssi, 0] + node3(n)]
    r2 = int(float(g('reading2', 0)))
    if kind == 'wtr':
        return [[0, 0x18, 0, seq, (r >> 8) & 0xFF, r & 0xFF, (r2 >> 8) & 0xFF, r2 & 0xFF, rssi, 0] + node3(n)]
    if kind == 'wtrext':
        return [[0, 0x19, 0, seq, (r >> 8) & 0xFF, r & 0xFF, (r2 >> 8) & 0xFF, r2 & 0xFF, b(g('battery', 90)),
                 b(g('temp', 20)), rssi, 0] + node3(n)]
    if kind == 'ht':
        return [[0, 0x22, (r >> 16) & 0xFF, (r >> 8) & 0xFF, r & 0xFF, seq, rssi, 0] + node3(n)]
    if kind == 'htext':
        return [[0, 0x24, (r >> 16) & 0xFF, (r >> 8) & 0xFF, r & 0xFF, seq, b(g('battery', 90)), b(g('temp', 20)), rssi, 0] + node3(n)]
    if kind == 'eng':
        dev = {'talvitra': 0, 'wtr': 1, 'humidity': 2}[g('dev', 'talvitra')]
        rep = {'data': 0, 'health': 1, 'error': 2}[g('report', 'data')]
        p = [0x03, dev << 5 | rep, 0] + node_eng(n) + [seq]
        units, battery = b(g('units', 0)), b(g('battery', 90))
        if dev == 2:
            return [p + [(r >> 16) & 0xFF, (r >> 8) & 0xFF, r & 0xFF, units, battery, rssi]]
        values = [float(v) for v in str(g('value', 0)).split('/')]
        for v in values:
            p += list(struct.pack('>f', v))
        if dev == 1:
            return [p + [units, battery, rssi] + [0] * (3 if rep == 0 else 5)]
        return [p + [units] + ([rssi] if rep == 0 else [battery, rssi] if rep == 1 else [battery, b(g('error', 1)), rssi])]
    if kind == 'modbus':
        values, fl = str(g('values', '1')).split('/'), g('float', '0') == '1'
        data = b''.join(struct.pack('>f', float(v)) if fl else struct.pack('>H', int(v)) for v in values)
        return [[0x11, 0, n & 0xFF] + list(data) + [rssi, 0, 0, 0, 1]]
    if kind == 'image':
        image = [(i * 7) & 0xFF for i in range(int(g('size', 100)))]
        if 'file' in a:
            data = open(a['file'], 'rb').read()
            head = re.match(rb'P5\s+(\d+)\s+\d+\s+\d+\s', data)
            image = list(data[head.end():])
            a = dict({'raster': int(head.group(1)), 'first': 190, 'frag': 198}, **a)
        size, first, frag = len(image), int(g('first', 40)), int(g('frag', 30))
        addr = list(struct.pack('>I', int(g('addr', n))))
        chunk = image[:first]
        packets = [[0x10, 0x00] + node_eng(n) + [size >> 8, size & 0xFF, b(g('status', 0x60)), b(g('number', 1)),
                    b(g('raster', 8)), len(chunk)] + chunk + [rssi] + addr]
        pos, f = first, 1
        while pos < size:
            chunk = image[pos:pos + frag]
            packets.append([0x10, 0x10 | (f & 0xF), len(chunk)] + chunk + [rssi] + addr)
            pos, f = pos + frag, f + 1
        return packets
    raise SystemExit('unknown packet kind ' + kind)

def parse(arg):
    if ':' not in arg:
        return [list(bytes.fromhex(arg))]
    kind, rest = arg.split(':', 1)
    return build(kind, dict(kv.split('=', 1) for kv in rest.split(',') if kv))

def endpoint(s):
    host, port = s.rsplit(':', 1)
    return host, int(port)

def main(argv):
    to, bind, wait, packets = ('127.0.0.1', 11100), ('127.0.0.2', 0), 2.0, []
    i = 0
    while i < len(argv):
        if argv[i] in ('--to', '--bind', '--wait'):
            opt, val = argv[i], argv[i + 1]
            i += 2
            if opt == '--to': to = endpoint(val)
            elif opt == '--bind': bind = endpoint(val)
            else: wait = float(val)
            continue
        packets += parse(argv[i])
        i += 1
    sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
    sock.bind(bind)
    try:   # the collector binds UDPPort on every local address, so downlinks to UDPPort are watched with a raw socket
        raw = socket.socket(socket.AF_INET, socket.SOCK_RAW, socket.IPPROTO_UDP)
    except PermissionError:
        raw = None
    for p in packets:
        sock.sendto(bytes(p), to)
        print('sent %s:%d %s' % (to[0], to[1], bytes(p).hex().upper()), flush=True)
        time.sleep(0.05)
    listen = raw or sock
    listen.settimeout(0.2)
    end = time.time() + wait
    while time.time() < end:
        try:
            data, src = listen.recvfrom(4096)
        except socket.timeout:
            continue
        if raw:
            head = (data[0] & 0xF) * 4
            if socket.inet_ntoa(data[16:20]) != bind[0]:
                continue
            sport, dport = struct.unpack('>HH', data[head:head + 4])
            src, data = (src[0], sport), data[head + 8:]
            print('received from %s:%d at port %d: %s' % (src[0], src[1], dport, data.hex().upper()), flush=True)
        else:
            print('received from %s:%d %s' % (src[0], src[1], data.hex().upper()), flush=True)

if __name__ == '__main__':
    main(sys.argv[1:])
