#!/usr/bin/env python3
"""Builds Support.plain.xml (the readable source of App's config) from the tMenu detail rows that
the part developers list in <tmenu dir>/<Part>.tsv (lines "<Dll>.<Type>[#..][|..]<TAB><fName>").
A row goes in only when the part is in All.slnx (so CI builds it) and bin/<Dll>.dll declares the type.
Then make-config.sh encrypts it into Support.xml with the code's own clsEncrypt.EncrptData.
Usage: make-config.py [tmenu dir] [bin dir]"""
import glob, os, re, subprocess, sys
from xml.sax.saxutils import escape

here = os.path.dirname(os.path.abspath(__file__))
tdir = sys.argv[1] if len(sys.argv) > 1 else "/tmp/team/tmenu"
bdir = sys.argv[2] if len(sys.argv) > 2 else os.path.join(here, "../../../bin")

root = os.path.join(here, "../../..")
built = set()
for proj in re.findall(r'Path="([^"]+)"', open(os.path.join(root, "All.slnx")).read()):
    m = re.search(r"<AssemblyName>([^<]+)<", open(os.path.join(root, proj)).read())
    built.add(m.group(1) if m else os.path.splitext(os.path.basename(proj))[0])

def types_of(dll, cache={}):
    if dll not in built: return set()
    if dll not in cache:
        path = os.path.join(bdir, dll + ".dll")
        out = subprocess.run(["monodis", "--typedef", path], capture_output=True, text=True).stdout if os.path.exists(path) else ""
        cache[dll] = set(re.findall(r"^\d+: (\S+)", out, re.M))
    return cache[dll]

parts = {}
for f in sorted(glob.glob(os.path.join(tdir, "*.tsv"))):
    for line in open(f, encoding="utf-8"):
        if "\t" not in line.strip("\n"): continue
        fclass, fname = line.rstrip("\r\n").split("\t", 1)
        dll, typ = fclass.split(".")[0], re.split(r"[#|]", fclass)[0]
        if fname and typ in types_of(dll):
            parts.setdefault(dll, []).append((fclass, fname))

def menu(fid, name, parent, level, detail, cls=""):
    return (f"  <tMenu><fID>{fid}</fID><fName>{escape(name)}</fName><fParent>{parent}</fParent>"
            f"<fLevel>{level}</fLevel><fIsDetail>{detail}</fIsDetail><fClass>{escape(cls)}</fClass></tMenu>")

rows = [menu("00", "智能搜索结果", "", 1, 0)]
for i, dll in enumerate(sorted(parts), 1):
    cid = "%02d" % i
    rows.append(menu(cid, dll, "", 1, 0))
    for j, (cls, name) in enumerate(parts[dll], 1):
        rows.append(menu(cid + "%03d" % j, name, cid, 2, 1, cls))

sys_rows = [("FormFormat", "NoticeTitle", "数据采集软件"), ("FormFormat", "Caption", "数据采集软件"),
            ("FormFormat", "CollectFormat", "Year"), ("FormFormat", "RunForm", ""),
            ("FormFormat", "HideTool", ""), ("FormFormat", "HidePanel", ""), ("FormFormat", "ZZGL", ""),
            ("FormFormat", "ExportFileType", ""), ("FormFormat", "IsSaveConfig", ""),
            ("FormFormat", "ExpandObject", ""),
            ("Tools", "Decrypt", ""), ("Tools", "Recover", ""), ("Tools", "Remote", "")]
rows += [f"  <tSys><fCate>{c}</fCate><fKey>{k}</fKey><fValue>{escape(v)}</fValue><fComment></fComment></tSys>"
         for c, k, v in sys_rows]

def table(name, cols):
    els = "".join(f'<xs:element name="{c}" type="xs:{t}" minOccurs="0"/>' for c, t in cols)
    return f'      <xs:element name="{name}"><xs:complexType><xs:sequence>{els}</xs:sequence></xs:complexType></xs:element>'

s = "string"
schema = "\n".join([
    '  <xs:schema id="NewDataSet" xmlns="" xmlns:xs="http://www.w3.org/2001/XMLSchema" xmlns:msdata="urn:schemas-microsoft-com:xml-msdata">',
    '    <xs:element name="NewDataSet" msdata:IsDataSet="true"><xs:complexType><xs:choice minOccurs="0" maxOccurs="unbounded">',
    table("tMenu", [("fID", s), ("fName", s), ("fParent", s), ("fLevel", "int"), ("fIsDetail", "int"),
                    ("fClass", s), ("fID1", "double"), ("fID2", "double"), ("fID3", "double")]),
    table("tSys", [("fCate", s), ("fKey", s), ("fValue", s), ("fComment", s)]),
    table("T_Other", [("fID", s), ("fTable", s), ("fSQL", s)]),
    '    </xs:choice></xs:complexType></xs:element>', '  </xs:schema>'])

with open(os.path.join(here, "Support.plain.xml"), "w", encoding="utf-8") as out:
    out.write('<?xml version="1.0" standalone="yes"?>\n<NewDataSet>\n' + schema + "\n" + "\n".join(rows) + "\n</NewDataSet>\n")
print("parts:", {k: len(v) for k, v in parts.items()})
