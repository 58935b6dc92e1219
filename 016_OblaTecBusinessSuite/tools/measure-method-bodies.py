#!/usr/bin/env python3
"""Counts part 016's method-body errors, which the real build hides while declaration errors remain.

Copies the part into a work folder (default /tmp/016-measure; the other parts are linked, so their
built outputs in out/ are used as they are: build 016 for real once first), patches the declaration
errors away in the copy only (missing types -> Object or UserControl, unmatched Implements, Handles
and Overrides dropped) and builds it again until the method-body errors show. Writes the last build
log to the work folder. The tree is not changed.
"""
import re,os,subprocess,sys,collections
ROOT=os.path.dirname(os.path.dirname(os.path.dirname(os.path.abspath(__file__))))
WORK=sys.argv[1] if len(sys.argv)>1 else "/tmp/016-measure"
M=os.path.join(WORK,"016_OblaTecBusinessSuite")
SRC=os.path.join(ROOT,"016_OblaTecBusinessSuite")
os.makedirs(WORK,exist_ok=True)
for d in os.listdir(ROOT):
    if d not in ("016_OblaTecBusinessSuite",".git") and not os.path.exists(os.path.join(WORK,d)):
        os.symlink(os.path.join(ROOT,d),os.path.join(WORK,d))
subprocess.run(["rsync","-a","--delete","--exclude","obj","--exclude","bin","--exclude","tools",SRC+"/",M+"/"],check=True)
def build():
    r=subprocess.run("cd "+WORK+" && dotnet build 016_OblaTecBusinessSuite/src/OblaTecBusinessSuite.vbproj -nologo -v q -clp:ErrorsOnly -m:2 -p:BuildProjectReferences=false" + ("" if not os.path.exists(M+"/src/obj/project.assets.json") else " --no-restore"),shell=True,capture_output=True,text=True)
    errs=[]
    seen=set()
    for l in r.stdout.split("\n"):
        m=re.match(r"\s*(/\S+?\.vb)\((\d+),(\d+)\): error (BC\d+): (.*?)(\s*\[/.*)?$",l)
        if m and l not in seen:
            seen.add(l); errs.append((m.group(1),int(m.group(2)),int(m.group(3)),m.group(4),m.group(5)))
    return errs,r.stdout
for it in range(8):
    errs,out=build()
    print("iteration",it,"errors",len(errs),collections.Counter(e[3] for e in errs).most_common(8))
    if not errs or any(e[3] not in ('BC30002','BC30149','BC30401','BC30284','BC30389','BC30590','BC31035') for e in errs): break
    # method-body stage reached if some error type outside declaration-ish set or count jumped
    byfile=collections.defaultdict(list)
    for e in errs: byfile[e[0]].append(e)
    patched=0
    for f,es in byfile.items():
        L=open(f,encoding="utf-8-sig").read().split("\n")
        for (_,ln,col,code,msg) in sorted(es,key=lambda e:(-e[1],-e[2])):
            s=L[ln-1]
            if code=="BC30002":
                t=re.match(r"Type '([^']+)'",msg).group(1)
                idx=s.find(t,max(0,col-1-len(t)))
                if idx<0: idx=s.find(t)
                if idx>=0:
                    rep="System.Windows.Forms.UserControl" if re.match(r"\s*Inherits\b",s) else "Object"
                    L[ln-1]=s[:idx]+rep+s[idx+len(t):]; patched+=1
            elif code in ("BC30401","BC31035"):
                L[ln-1]=re.sub(r"\s+Implements\s+[\w.]+(\s*,\s*[\w.]+)*\s*$","",s); patched+=1
            elif code=="BC30149":
                iface=re.search(r"for interface '([\w.]+)'",msg).group(1).split(".")[-1]
                # drop the interface from Implements lines of the class
                for k in range(ln-1,min(ln+5,len(L))):
                    if re.match(r"\s*Implements\b",L[k]) and re.search(r"\b"+iface+r"\b",L[k]):
                        L[k]=re.sub(r"(,\s*)?([\w.]*\.)?"+iface+r"\b(\s*,)?",lambda m: "," if (m.group(1) and m.group(3)) else "",L[k])
                        if re.match(r"\s*Implements\s*$",L[k]): L[k]=""
                        patched+=1; break
            elif code=="BC30284":
                L[ln-1]=re.sub(r"\bOverrides\b","Overridable",s,1); patched+=1
            elif code=="BC30389":
                if s.strip().startswith("Imports"): L[ln-1]="'"+s; patched+=1
            elif code=="BC30590":
                L[ln-1]=re.sub(r"\s+Handles\s+.*$","",s); patched+=1
        open(f,"w",encoding="utf-8").write("\n".join(L))
    print(" patched",patched)
    if patched==0: break
open(os.path.join(WORK,"method-bodies.log"),"w").write(out)
print("log:",os.path.join(WORK,"method-bodies.log"))
