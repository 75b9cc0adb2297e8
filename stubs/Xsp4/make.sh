#!/bin/sh
# Stand-in for a working xsp4: builds DIR/xsp4.exe (default stubs/Xsp4/bin) from Debian's xsp4.exe,
# whose legacy TLS references Mono 6.8 can't load, as patch-xsp4.py describes, with XspTls.dll beside
# it. Needs mono-xsp4, mono-devel (mcs, ikdasm, ilasm) and python3. Run it as
#   MONO_PATH=DIR mono DIR/xsp4.exe --address 127.0.0.1 --port N --root ... --nonstop
set -e
here=$(cd "$(dirname "$0")" && pwd)
out=${1:-$here/bin}
mkdir -p "$out"
if [ -f "$out/xsp4.exe" ] && [ "$out/xsp4.exe" -nt /usr/lib/mono/4.5/xsp4.exe ] && [ "$out/xsp4.exe" -nt "$here/patch-xsp4.py" ]; then
  exit 0
fi
mcs -target:library -out:"$out/XspTls.dll" "$here/XspTls.cs"
ikdasm /usr/lib/mono/4.5/xsp4.exe > "$out/xsp4.il"
python3 "$here/patch-xsp4.py" "$out/xsp4.il" "$out/xsp4.patched.il" "$here/valuetypes.txt"
ilasm /output:"$out/xsp4.exe" /exe "$out/xsp4.patched.il" > "$out/ilasm.log" || { cat "$out/ilasm.log"; exit 1; }
rm -f "$out/xsp4.il" "$out/xsp4.patched.il" "$out/ilasm.log"
