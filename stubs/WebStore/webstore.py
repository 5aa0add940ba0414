# Stand-in for the web store's API (POST /do/WS/NetoAPI, headers NETOAPI_ACTION and NETOAPI_KEY) that
# prs_netowebservice calls. It answers from, and writes back to, a JSON file holding
# {"key": ..., "Item": [...], "Order": [...], "Customer": [...], "Warehouse": [...]}, all values strings.
# Usage: python3 webstore.py 127.0.0.1:<port> <data.json>
import json, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

DATA = sys.argv[2]
LISTS = {'Item': 'SKU', 'Order': 'OrderID', 'Customer': 'Username', 'Warehouse': 'WarehouseID'}
lock = threading.Lock()


def load():
    try:
        with open(DATA) as f:
            return json.load(f)
    except FileNotFoundError:
        return {}


def refuse(text):
    return {'Ack': 'Error', 'Messages': {'Warning': {'Description': text}}}


def wanted(rec, flt):
    for k, want in flt.items():
        have = rec.get(k[:-4] if k.endswith('From') else k[:-2] if k.endswith('To') else k, '')
        if k == 'OutputSelector':
            continue
        if k.endswith('From') and have < want or k.endswith('To') and have > want:
            return False
        if not k.endswith(('From', 'To')) and have not in (want if isinstance(want, list) else [want]):
            return False
    return True


def pick(rec, sel):
    return {k: v for k, v in rec.items() if not sel or k in sel or any(
        s.endswith('Address') and k.startswith(s[:-7]) for s in sel)}


def update(data, name, recs):
    key, done = LISTS[name], []
    for new in recs:
        old = next((r for r in data.get(name, []) if r.get(key) == new.get(key)), None)
        if old is None:
            return refuse('%s %s not found' % (name, new.get(key)))
        for k, v in new.items():
            if k == 'WarehouseQuantity':
                ids = [w['WarehouseID'] for w in data.get('Warehouse', [])]
                for w in v:
                    if w['WarehouseID'] not in ids:
                        return refuse('Warehouse %s not found' % w['WarehouseID'])
                    q = old.setdefault(k, [])
                    q[:] = [x for x in q if x['WarehouseID'] != w['WarehouseID']]
                    q.append({'WarehouseID': w['WarehouseID'], 'Quantity': w['Quantity']})
            else:
                old[k] = v[0] if isinstance(v, list) and v and isinstance(v[0], str) else v
        done.append({key: old[key]})
    with open(DATA, 'w') as f:
        json.dump(data, f, separators=(",", ":"))
    return {name: done, 'Ack': 'Success'}


class Api(BaseHTTPRequestHandler):
    def do_POST(self):
        req = json.loads(self.rfile.read(int(self.headers['Content-Length'] or 0)) or '{}')
        action = self.headers['NETOAPI_ACTION'] or ''
        with lock:
            data = load()
            name = action[3:] if action.startswith('Get') else action[6:] if action.startswith('Update') else ''
            if self.path != '/do/WS/NetoAPI' or name not in LISTS:
                out = refuse('Unknown action ' + action)
            elif self.headers['NETOAPI_KEY'] != data.get('key'):
                out = refuse('Invalid API Key')
            elif action.startswith('Get'):
                flt = req.get('Filter', {})
                sel = flt.get('OutputSelector')
                out = {name: [pick(r, sel) for r in data.get(name, []) if wanted(r, flt)], 'Ack': 'Success'}
            else:
                out = update(data, name, req.get(name, []))
        body = json.dumps(out, separators=(',', ':')).encode()
        self.send_response(200)
        self.send_header('Content-Type', 'application/json')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)


host, port = sys.argv[1].rsplit(':', 1)
ThreadingHTTPServer((host, int(port)), Api).serve_forever()
