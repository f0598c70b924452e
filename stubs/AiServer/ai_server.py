# Stand-in for an OpenAI-compatible AI service (chat completions), local on 127.0.0.1.
"""Stand-in for an OpenAI-compatible AI service (chat completions) for the Copilot pane.

Usage: python3 ai_server.py PORT   (listens on 127.0.0.1:PORT; POST .../chat/completions)

It answers each request from what it is sent: the sheet context and the question the add-in puts in
the last user message. The answer is the JSON object CopilotService.Parse reads
({"reply", "suggestions", "actions"}). Commands it understands in a question (address in A1 form):
  công thức D2:D5 =B2*C2     -> setFormula        giá trị A7 x|1/y|2  -> setValues (rows "/", cells "|")
  định dạng B2:B5 #,##0.00   -> numberFormat      bảng A1:C5          -> createTable
  giãn cột A1:C5             -> autofit           tổng                -> sums the numbers of the selection
A request without a bearer key gets 401.
"""
import json, re, sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

ADDR = r"((?:'[^']+'|[^\s!]+)!)?[A-Za-z]{1,3}\d+(?::[A-Za-z]{1,3}\d+)?"


def parse_context(text):
    ctx = {"sheet": "", "used": "", "sel": "", "cells": {}}
    for line in text.splitlines():
        if line.startswith("Sheet: "):
            ctx["sheet"] = line[7:].strip()
        elif line.startswith("Vùng dữ liệu: "):
            ctx["used"] = line.split(": ", 1)[1].strip()
        elif line.startswith("Vùng chọn: "):
            ctx["sel"] = line.split(": ", 1)[1].strip()
        else:
            for part in line.split(" | "):
                m = re.match(r"^([A-Z]{1,3}\d+)=(.*)$", part)
                if m:
                    ctx["cells"][m.group(1)] = m.group(2)
    return ctx


def col_num(letters):
    n = 0
    for ch in letters.upper():
        n = n * 26 + ord(ch) - 64
    return n


def in_range(cell, rng):
    m = re.match(r"([A-Z]+)(\d+)", cell)
    parts = rng.split(":") if rng else []
    if not m or not parts:
        return False
    a = re.match(r"([A-Z]+)(\d+)", parts[0].upper())
    b = re.match(r"([A-Z]+)(\d+)", parts[-1].upper())
    c, r = col_num(m.group(1)), int(m.group(2))
    return col_num(a.group(1)) <= c <= col_num(b.group(1)) and int(a.group(2)) <= r <= int(b.group(2))


def number(text):
    try:
        return float(text)
    except ValueError:
        return None


def actions_for(question, sheet):
    acts = []
    for kind, pat in (("setFormula", r"công thức\s+(" + ADDR + r")\s+(=[^;\n]+)"),
                      ("setValues", r"giá trị\s+(" + ADDR + r")\s+([^;\n]+)"),
                      ("numberFormat", r"định dạng\s+(" + ADDR + r")\s+([^;\n]+)"),
                      ("createTable", r"bảng\s+(" + ADDR + r")()"),
                      ("autofit", r"giãn cột\s+(" + ADDR + r")()")):
        for m in re.finditer(pat, question, re.IGNORECASE):
            address, arg = m.group(1), m.group(3).strip()
            act = {"kind": kind, "sheet": sheet, "address": address, "formula": "", "numberFormat": "", "values": []}
            if kind == "setFormula":
                act["formula"] = arg
            elif kind == "setValues":
                act["values"] = [row.split("|") for row in arg.split("/")]
            elif kind == "numberFormat":
                act["numberFormat"] = arg
            acts.append(act)
    return acts


def answer(messages):
    last = next((m.get("content", "") for m in reversed(messages) if m.get("role") == "user"), "")
    if "[Câu hỏi]" not in last:  # a suggestion request: the context alone
        ctx = parse_context(last)
        sel, used = ctx["sel"] or "A1", ctx["used"] or "A1"
        return {"reply": "", "actions": [], "suggestions": [
            "Tính tổng vùng %s?" % sel, "Định dạng số cho %s?" % sel, "Tạo bảng từ %s?" % used]}
    context, question = last.split("[Câu hỏi]", 1)
    question = question.strip()
    ctx = parse_context(context.replace("[Ngữ cảnh sheet]", ""))
    turns = sum(1 for m in messages if m.get("role") == "user") - 1
    reply = "Sheet %s, vùng dữ liệu %s, vùng chọn %s. Bạn hỏi: %s" % (ctx["sheet"], ctx["used"], ctx["sel"], question)
    if turns:
        reply += " (lượt %d)" % (turns + 1)
    if "tổng" in question.lower():
        nums = [number(v) for k, v in ctx["cells"].items() if in_range(k, ctx["sel"])]
        reply += "\nTổng vùng %s: %g" % (ctx["sel"], sum(n for n in nums if n is not None))
    headers = [v for k, v in sorted(ctx["cells"].items()) if re.match(r"^[A-Z]+1$", k) and number(v) is None]
    return {"reply": reply, "suggestions": ["Tính tổng cột %s?" % h for h in headers],
            "actions": actions_for(question, ctx["sheet"])}


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if not self.headers.get("Authorization", "").startswith("Bearer ") or len(self.headers["Authorization"]) <= 7:
            return self.send(401, {"error": {"message": "Thiếu API key."}})
        try:
            req = json.loads(body.decode("utf-8"))
            content = json.dumps(answer(req["messages"]), ensure_ascii=False)
        except (ValueError, KeyError, TypeError) as ex:
            return self.send(400, {"error": {"message": "Yêu cầu không hợp lệ: %s" % ex}})
        self.send(200, {"object": "chat.completion", "model": req.get("model", ""),
                        "choices": [{"index": 0, "finish_reason": "stop",
                                     "message": {"role": "assistant", "content": content}}]})

    def send(self, code, obj):
        data = json.dumps(obj, ensure_ascii=False).encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
