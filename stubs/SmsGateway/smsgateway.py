# Stand-in for the SMS gateway that prs_smswebservice calls: POST /sms/send and /sms/price, GET /statistics/sms
# and /account, Basic auth. It keeps the account in a JSON file:
# {"username": ..., "key": ..., "balance": 10.0, "price": 0.08, "messages": [...]}; a message costs price per
# 160 characters, is refused (status INVALID_RECIPIENT, INSUFFICIENT_CREDIT) or kept and charged.
# Usage: python3 smsgateway.py 127.0.0.1:<port> <data.json>
import base64, gzip, json, sys, threading, time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

DATA = sys.argv[2]
lock = threading.Lock()


def reply(code, rc, msg, data=None):
    return code, {'http_code': code, 'response_code': rc, 'response_msg': msg, 'data': data or {}}


def messages(acct, req, send):
    out, total, balance = [], 0.0, acct['balance']
    for m in req.get('messages', []):
        to = m.get('to', '').strip()
        price = round(acct['price'] * (len(m.get('body', '')) // 160 + 1), 4)
        status = 'INVALID_RECIPIENT' if not to.lstrip('+').isdigit() else \
            'INSUFFICIENT_CREDIT' if price > balance else 'SUCCESS'
        r = dict(m, to=to, status=status, message_price=str(price), date=str(int(time.time())),
                 message_id='%d' % (len(acct['messages']) + len(out) + 1))
        if status == 'SUCCESS':
            balance, total = balance - price, total + price
        out.append(r)
    if send:
        acct['balance'] = round(balance, 4)
        acct['messages'] += [m for m in out if m['status'] == 'SUCCESS']
    return reply(200, 'SUCCESS', 'Messages queued for delivery.' if send else 'Here are some results.',
                 {'total_price': round(total, 4), 'total_count': len(out), 'messages': out})


class Gateway(BaseHTTPRequestHandler):
    def answer(self, method):
        with lock:
            try:
                with open(DATA) as f:
                    acct = json.load(f)
            except FileNotFoundError:
                acct = {}
            auth = (self.headers['Authorization'] or '').split(' ')[-1]
            if not acct or base64.b64decode(auth).decode() != acct['username'] + ':' + acct['key']:
                code, out = reply(401, 'INVALID_CREDENTIALS', 'Your Username or Unique Key is incorrect.')
            elif method == 'POST' and self.path in ('/sms/send', '/sms/price'):
                req = json.loads(self.rfile.read(int(self.headers['Content-Length'] or 0)))
                code, out = messages(acct, req, self.path == '/sms/send')
            elif method == 'GET' and self.path == '/account':
                code, out = reply(200, 'SUCCESS', "Here's your account",
                                  {'username': acct['username'], 'balance': str(acct['balance'])})
            elif method == 'GET' and self.path == '/statistics/sms':
                code, out = reply(200, 'SUCCESS', 'Here are some statistics.', {
                    'total_count': len(acct['messages']),
                    'total_price': round(sum(float(m['message_price']) for m in acct['messages']), 4)})
            else:
                code, out = reply(404, 'NOT_FOUND', 'Not found.')
            if acct:
                with open(DATA, 'w') as f:
                    json.dump(acct, f, separators=(",", ":"))
        body = json.dumps(out).encode()
        self.send_response(code)
        self.send_header('Content-Type', 'application/json')
        if 'gzip' in (self.headers['Accept-Encoding'] or ''):  # as the gateway does: compressed when the client accepts it
            body = gzip.compress(body)
            self.send_header('Content-Encoding', 'gzip')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        self.answer('GET')

    def do_POST(self):
        self.answer('POST')


host, port = sys.argv[1].rsplit(':', 1)
ThreadingHTTPServer((host, int(port)), Gateway).serve_forever()
