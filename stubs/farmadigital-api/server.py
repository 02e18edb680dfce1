#!/usr/bin/env python3
"""Marketplace API stand-in: a small HTTP server on 127.0.0.1.

Usage: server.py PORT DATA.json PRODUCTS.json
DATA.json holds the drugstores ({"login", "pass", "cod_drugstore"}) and the orders their customers
placed (shaped like PedidosDTO, with "cod_drugstore" and "status"). The products that drugstores
send are kept in PRODUCTS.json, so a run can be looked at.
  POST /drugstore/auth        {"login","pass"} -> {"cod_drugstore","access_token"}
  POST /product/batch         stores each product under a new id -> [{"id","cod_product","cod_drugstore"},...]
  PUT  /product/{id}          replaces that stored product and answers it
  GET  /order/open/{cod}      that drugstore's open orders, [] when none
Every call but auth needs "Authorization: Bearer TOKEN" with a token it issued; errors answer {"error": "..."}.
"""
import json, os, secrets, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

LOCK = threading.Lock()
TOKENS = {}


def load(path, default):
    if os.path.exists(path):
        with open(path, encoding="utf-8") as f:
            return json.load(f)
    return default


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def answer(self, status, obj):
        body = json.dumps(obj, separators=(",", ":"), ensure_ascii=False).encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def body(self):
        length = int(self.headers.get("Content-Length") or 0)
        return json.loads(self.rfile.read(length).decode("utf-8") or "null")

    def drugstore(self):
        auth = self.headers.get("Authorization") or ""
        return TOKENS.get(auth[7:]) if auth.startswith("Bearer ") else None

    def do_POST(self):
        try:
            data = self.body()
        except ValueError:
            return self.answer(400, {"error": "invalid json"})
        if self.path == "/drugstore/auth":
            for store in self.server.data["drugstores"]:
                if isinstance(data, dict) and store["login"] == data.get("login") and store["pass"] == data.get("pass"):
                    token = secrets.token_hex(16)
                    TOKENS[token] = store["cod_drugstore"]
                    return self.answer(200, {"cod_drugstore": store["cod_drugstore"], "access_token": token})
            return self.answer(401, {"error": "invalid login or password"})
        cod = self.drugstore()
        if cod is None:
            return self.answer(401, {"error": "invalid token"})
        if self.path != "/product/batch":
            return self.answer(404, {"error": "not found"})
        if not isinstance(data, dict) or not isinstance(data.get("products"), list):
            return self.answer(400, {"error": "products missing"})
        reply = []
        with LOCK:
            store = self.server.products
            for product in data["products"]:
                store["next_id"] += 1
                product["cod_drugstore"] = cod
                store["products"][str(store["next_id"])] = product
                reply.append({"id": store["next_id"], "cod_product": product.get("cod_product"), "cod_drugstore": cod})
            self.server.save()
        self.answer(200, reply)

    def do_PUT(self):
        cod = self.drugstore()
        if cod is None:
            return self.answer(401, {"error": "invalid token"})
        try:
            data = self.body()
        except ValueError:
            return self.answer(400, {"error": "invalid json"})
        pid = self.path[len("/product/"):] if self.path.startswith("/product/") else ""
        with LOCK:
            products = self.server.products["products"]
            if pid not in products or products[pid].get("cod_drugstore") != cod or not isinstance(data, dict):
                return self.answer(404, {"error": "product %s not found" % pid})
            data["cod_drugstore"] = cod
            data["id"] = pid
            products[pid] = data
            self.server.save()
        self.answer(200, data)

    def do_GET(self):
        cod = self.drugstore()
        if cod is None:
            return self.answer(401, {"error": "invalid token"})
        if not self.path.startswith("/order/open/"):
            return self.answer(404, {"error": "not found"})
        wanted = self.path[len("/order/open/"):]
        if wanted != cod:
            return self.answer(403, {"error": "drugstore %s not allowed" % wanted})
        orders = [{k: v for k, v in o.items() if k not in ("cod_drugstore", "status")}
                  for o in self.server.data.get("orders", [])
                  if o.get("cod_drugstore") == cod and o.get("status") == "open"]
        self.answer(200, orders)


class Server(ThreadingHTTPServer):
    daemon_threads = True

    def save(self):
        with open(self.products_path, "w", encoding="utf-8") as f:
            json.dump(self.products, f, ensure_ascii=False, indent=1)


def main():
    port, data_path, products_path = int(sys.argv[1]), sys.argv[2], sys.argv[3]
    server = Server(("127.0.0.1", port), Handler)
    server.data = load(data_path, {"drugstores": [], "orders": []})
    server.products_path = products_path
    server.products = load(products_path, {"next_id": 0, "products": {}})
    print("marketplace api stand-in on http://127.0.0.1:%d" % port, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
