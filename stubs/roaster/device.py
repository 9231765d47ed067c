#!/usr/bin/env python3
"""Stand-in for the roaster datalogger's bootloader, the device that CFUpdater flashes.

It speaks the bootloader's side of the serial protocol on one end of a socat pty pair (the
updater opens the other end as COMn): it sends 'U' and checks for 0x55, sends the size codes
(page, flash, EEPROM), sends '>' and waits for '<', then sends '!' for each page and checks the
frame (page number high and low, PageSize data bytes, checksum of the data bytes) until FF FF.
What arrived is stored at page x PageSize and written to --out.
Options drive the other paths: --resend N asks for the first page again N times with '@' (the
fourth makes the updater abort), --eeprom sends ')', --lockbits sends '%'.
Exit code: 0 after FF FF, 3 after the updater's abort, 1 on a protocol error.
"""
import argparse
import os
import select
import sys
import time
import tty

PAGE_SIZES = {'Q': 0x20, 'R': 0x40, 'S': 0x80, 'T': 0x100, 'V': 0x200}


def main():
    ap = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    ap.add_argument('port', help='the device end of the pty pair')
    ap.add_argument('--out', default='received.bin', help='file for the received flash image')
    ap.add_argument('--page-code', default='S', choices=sorted(PAGE_SIZES))
    ap.add_argument('--resend', type=int, default=0, help="'@' requests after the first page")
    ap.add_argument('--eeprom', action='store_true', help="send ')' before the first page")
    ap.add_argument('--lockbits', action='store_true', help="send '%%' before the first page")
    ap.add_argument('--timeout', type=float, default=30.0)
    args = ap.parse_args()

    fd = os.open(args.port, os.O_RDWR | os.O_NOCTTY)
    tty.setraw(fd)

    def log(message):
        print('device: ' + message, flush=True)

    def send(text):
        os.write(fd, text.encode('latin-1'))

    def read(count, timeout=args.timeout):
        data = b''
        while len(data) < count:
            ready, _, _ = select.select([fd], [], [], timeout)
            if not ready:
                return data
            data += os.read(fd, count - len(data))
        return data

    def fail(message):
        log('error: ' + message)
        sys.exit(1)

    # The updater opens its port only after it has parsed the hex file: ask until it answers.
    deadline = time.time() + args.timeout
    while read(1, 0.5) != b'\x55':
        if time.time() > deadline:
            fail("no 0x55 answer to 'U'")
        send('U')
    read(64, 0.5)  # answers to repeated 'U's
    log("identified: 0x55 answers 'U'")

    page_size = PAGE_SIZES[args.page_code]
    send(args.page_code + 'n4')  # page size, flash 0x8000, EEPROM 0x1000
    send('>')
    if read(1) != b'<':
        fail("no '<' answer to '>'")
    log('transfer started, page size %d' % page_size)

    if args.eeprom:
        send(')')
        if read(2) != b'\xff\xff':
            fail("no FF FF answer to ')'")
        send('E')  # the one character the updater reads back after FF FF
        log("EEPROM request: FF FF, no EEPROM data")
    if args.lockbits:
        send('%')
        bits = read(2)
        if len(bits) != 2:
            fail("no lock bits answer to '%'")
        log('lock bits: %02X %02X' % tuple(bits))

    image = bytearray()
    expected = 0
    resends = 0
    request = '!'
    while True:
        send(request)
        head = read(2)
        if head == b'\xff\xff':
            break
        frame = read(page_size + 1)
        if len(head) != 2 or len(frame) != page_size + 1:
            fail('short frame after %r' % request)
        page = head[0] << 8 | head[1]
        data, checksum = frame[:page_size], frame[page_size]
        if checksum != sum(data) & 0xFF:
            fail('page %d: checksum %02X, data sums to %02X' % (page, checksum, sum(data) & 0xFF))
        if request == '@':
            resends += 1
            if page != expected - 1:
                fail("resend gave page %d, not %d" % (page, expected - 1))
            log('resend %d: page %d again' % (resends, page))
            if resends == 4:
                log('the fourth resend makes the updater abort')
                break
        else:
            if page != expected:
                fail('page %d, expected %d' % (page, expected))
            expected += 1
        end = (page + 1) * page_size
        if len(image) < end:
            image.extend(b'\xff' * (end - len(image)))
        image[page * page_size:end] = data
        request = '@' if expected == 1 and resends < args.resend else '!'

    with open(args.out, 'wb') as out:
        out.write(image)
    log('received %d pages, %d bytes, written to %s' % (expected, len(image), os.path.abspath(args.out)))
    sys.exit(3 if resends == 4 else 0)


if __name__ == '__main__':
    main()
