#!/usr/bin/env python3
"""Points 016's names for members of 017's/027's enums at the existing member of the same meaning.

The mapping is the set of tables under "## Enum member names" in ../BUILD-NOTES.md (one table per
enum: a row lists 016's names and the member they stand for). Run from anywhere; rewrites the
.vb files of the part in place and prints how many references it changed per enum.

Without arguments the tables above "Applied only where the compiler names the enum" are applied to
every `Enum.Name` reference. With `--errors BUILDLOG` every table is applied only where the compiler
reported "'Name' is not a member of 'X.Enum'" (BC30456), so enums whose short names recur elsewhere
are left alone.
"""
import os, re, sys, collections

HERE = os.path.dirname(os.path.abspath(__file__))
PART = os.path.dirname(HERE)
NOTES = os.path.join(PART, "BUILD-NOTES.md")
SRC = PART

# Qualifier that must stand right before the enum name (None: any or none).
QUALIFIER = {"ContentType": "PropertyInfo"}
# Bare names allowed without that qualifier.
BARE_OK = {"ContentType": {"ptbusiness"}}


def read_tables(second_round=True):
    text = open(NOTES, encoding="utf-8").read()
    part = text.split("## Enum member names", 1)[1]
    part = re.split(r"\n## ", part, 1)[0]
    if not second_round:
        part = part.split("### Applied only where the compiler names the enum", 1)[0]
    tables = collections.defaultdict(dict)
    enum = None
    for line in part.split("\n"):
        if line.startswith("### ") or line.startswith("#### "):
            head = line.lstrip("#").strip().split(" (")[0].split(" / ")[0]
            enum = head.split(".")[-1].strip()
            continue
        m = re.match(r"\|\s*([^|]+?)\s*\|\s*(\w+)\s*\|\s*$", line)
        if not m or enum is None or m.group(1).startswith("016 names") or set(m.group(1)) <= set("-"):
            continue
        names, member = m.group(1), m.group(2)
        target_enum = enum
        if ":" in names:
            target_enum, names = [x.strip() for x in names.split(":", 1)]
        if not re.fullmatch(r"\w+", target_enum):
            continue
        for n in names.split(","):
            n = n.strip()
            if not n:
                continue
            old = tables[target_enum].get(n.lower())
            if old and old != member:
                sys.exit(f"{target_enum}.{n}: two members ({old}, {member})")
            tables[target_enum][n.lower()] = member
    return tables


def next_method_line(lines, i):
    j = i + 1
    while j < len(lines):
        s = lines[j].strip()
        if s and not s.startswith("<") and not s.startswith("'") and "CallableActionMode" not in s:
            return s
        j += 1
    return ""


def apply_at_errors(log):
    tables = read_tables()
    sites = collections.defaultdict(set)
    for l in open(log, encoding="utf-8", errors="replace"):
        m = re.search(r"src/OblaTec.BusinessSuite/(\S+?\.vb)\((\d+),\d+\): error BC30456: '\[?(\w+)\]?' is not a member of '([\w.]+)'", l)
        if m:
            f, ln, name, typ = m.groups()
            enum = typ.split(".")[-1]
            if name.lower() in tables.get(enum, {}):
                sites[f].add((int(ln), enum, name))
    counts = collections.Counter()
    for f, items in sites.items():
        path = os.path.join(SRC, f)
        raw = open(path, "rb").read()
        bom = raw.startswith(b"\xef\xbb\xbf")
        lines = raw.decode("utf-8-sig").split("\n")
        for ln, enum, name in items:
            member = tables[enum][name.lower()]
            new = re.sub(r"\b" + enum + r"\.\[?" + name + r"\]?(?!\w)", enum + "." + member, lines[ln - 1])
            if new != lines[ln - 1]:
                lines[ln - 1] = new
                counts[enum] += 1
        open(path, "wb").write((b"\xef\xbb\xbf" if bom else b"") + "\n".join(lines).encode("utf-8"))
    for e, n in sorted(counts.items()):
        print(f"{e}: {n}")


def main():
    if len(sys.argv) > 2 and sys.argv[1] == "--errors":
        return apply_at_errors(sys.argv[2])
    tables = read_tables(second_round=False)
    pat = re.compile(r"((?:\w+\.)*)\b(" + "|".join(tables) + r")\.(\[?)(\w+)(\]?)(?!\w)")
    counts = collections.Counter()
    for dp, dn, fn in os.walk(SRC):
        for f in fn:
            if not f.endswith(".vb"):
                continue
            path = os.path.join(dp, f)
            raw = open(path, "rb").read()
            bom = raw.startswith(b"\xef\xbb\xbf")
            text = raw.decode("utf-8-sig")
            lines = text.split("\n")
            changed = False
            for i, line in enumerate(lines):
                def repl(m):
                    qual, enum, lb, name, rb = m.groups()
                    member = tables[enum].get(name.lower())
                    if member is None or member == name:
                        return m.group(0)
                    need = QUALIFIER.get(enum)
                    last = qual.rstrip(".").split(".")[-1] if qual else ""
                    if need and last != need and not (not qual and name.lower() in BARE_OK.get(enum, ())):
                        return m.group(0)
                    if enum == "CallableActionMode" and name.lower() == "custom":
                        member = "SharedAction" if re.search(r"\bShared\b", next_method_line(lines, i)) else "None"
                    if enum == "ExpansionMode" and member.startswith("Load"):
                        lits = re.findall(r'"([^"]*)"', line[:m.start()])
                        if not lits or not lits[-1].lower().endswith("_id"):
                            member = "None"
                    counts[enum] += 1
                    return qual + enum + "." + ("[" + member + "]" if member.lower() in ("none",) and False else member)
                new = pat.sub(repl, line)
                if new != line:
                    lines[i] = new
                    changed = True
            if changed:
                out = "\n".join(lines).encode("utf-8")
                open(path, "wb").write((b"\xef\xbb\xbf" if bom else b"") + out)
    for e, n in sorted(counts.items()):
        print(f"{e}: {n}")


if __name__ == "__main__":
    main()
