#!/usr/bin/env python3
"""Stand-in on this machine for the outside services the ticket system calls:

- the OneSignal push service (POST /api/v1/notifications): keeps every notification it
  receives; GET /api/v1/notifications gives them back;
- Stripe (billing, not rebuilt): the customer's subscription, its product and prices, a change
  of quantity or price, invoices. The subscription is "unpaid"; only a test's own call to
  POST /standin/stripe (JSON: status, quantity, prices {id: cents}) sets it otherwise;
- OpenAI (POST /v1/chat/completions, streamed): the answer is the request's last user message
  without the instruction in front of its first colon, sent word by word.

Usage: server.py [port]   (default 5090, on localhost only)
"""
import json
import sys
import time
import uuid
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

notifications = []
stripe = {"status": "unpaid", "quantity": 1, "price": "price_local", "prices": {}, "invoices": []}


def subscription(customer):
    return {
        "id": "sub_local", "object": "subscription", "customer": customer, "status": stripe["status"],
        "items": {"object": "list", "has_more": False, "url": "/v1/subscription_items", "data": [{
            "id": "si_local", "object": "subscription_item", "quantity": stripe["quantity"],
            "price": {"id": stripe["price"], "object": "price", "product": "prod_local",
                      "unit_amount": stripe["prices"].get(stripe["price"])}}]},
    }


class Handler(BaseHTTPRequestHandler):
    def answer(self, status, body, content_type="application/json"):
        data = body if isinstance(body, bytes) else json.dumps(body).encode()
        self.send_response(status)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(data)))
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(data)

    def body(self):
        if self.headers.get("Transfer-Encoding", "").lower() != "chunked":
            return self.rfile.read(int(self.headers.get("Content-Length") or 0))
        data = b""
        while (size := int(self.rfile.readline().strip().split(b";")[0], 16)) > 0:
            data += self.rfile.read(size)
            self.rfile.readline()
        self.rfile.readline()
        return data

    def do_GET(self):
        url = urlparse(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        if url.path == "/api/v1/notifications":
            return self.answer(200, notifications)
        if url.path == "/v1/subscriptions":
            return self.answer(200, {"object": "list", "has_more": False, "url": url.path,
                                     "data": [subscription(query.get("customer"))]})
        if url.path.startswith("/v1/products/"):
            return self.answer(200, {"id": url.path.rsplit("/", 1)[1], "object": "product", "metadata": {}})
        if url.path.startswith("/v1/prices/"):
            price = url.path.rsplit("/", 1)[1]
            if price not in stripe["prices"]:
                return self.answer(404, {"error": {"type": "invalid_request_error", "message": f"No such price: '{price}'"}})
            return self.answer(200, {"id": price, "object": "price", "unit_amount": stripe["prices"][price]})
        if url.path == "/v1/invoices":
            return self.answer(200, {"object": "list", "has_more": False, "url": url.path, "data": stripe["invoices"]})
        self.answer(404, {"error": {"message": "not found"}})

    def do_POST(self):
        url = urlparse(self.path)
        if url.path == "/api/v1/notifications":
            notifications.append(json.loads(self.body()))
            return self.answer(200, {"id": str(uuid.uuid4()), "recipients": 1})
        if url.path == "/standin/stripe":
            stripe.update(json.loads(self.body()))
            return self.answer(200, stripe)
        if url.path.startswith("/v1/subscriptions/"):
            form = {k: v[0] for k, v in parse_qs(self.body().decode()).items()}
            if "items[0][quantity]" in form:
                stripe["quantity"] = int(form["items[0][quantity]"])
            if "items[0][price]" in form:
                stripe["price"] = form["items[0][price]"]
            return self.answer(200, subscription(None))
        if url.path == "/v1/chat/completions":
            return self.chat(json.loads(self.body()))
        self.answer(404, {"error": {"message": "not found"}})

    def chat(self, request):
        text = next((m.get("content") or "" for m in reversed(request.get("messages", [])) if m.get("role") == "user"), "")
        text = text.split(":", 1)[1].strip() if ":" in text else text.strip()
        self.send_response(200)
        self.send_header("Content-Type", "text/event-stream")
        self.send_header("Connection", "close")
        self.end_headers()
        for i, word in enumerate(text.split(" ")):
            chunk = {"id": "chatcmpl-local", "object": "chat.completion.chunk", "created": int(time.time()),
                     "model": request.get("model"), "choices": [{"index": 0, "finish_reason": None,
                     "delta": {"role": "assistant", "content": word if i == 0 else " " + word}}]}
            self.wfile.write(f"data: {json.dumps(chunk)}\n\n".encode())
        self.wfile.write(b"data: [DONE]\n\n")

    def log_message(self, format, *args):
        pass


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1]) if len(sys.argv) > 1 else 5090), Handler).serve_forever()
