#!/usr/bin/env python3
# Stand-in for a working xsp4: rewrites the IL of Debian's xsp4.exe (mono-xsp4 4.2), which no longer
# loads on Mono 6.8 because Mono.Security lost the legacy TLS types it names (mono/mono#18500).
# Those references are pointed at XspTls.dll (stand-ins; SSL is not offered), the assembly loses its
# strong name, and the class/valuetype keywords that Mono's ilasm needs and ikdasm leaves out are
# put back. Usage: patch-xsp4.py IN.il OUT.il VALUETYPES  (VALUETYPES: one [assembly]Type a line)
import re
import sys

source, target, valuetypes = sys.argv[1:4]
il = open(source).read()

il = il.replace('[Mono.Security]Mono.Security.Protocol.Tls.', '[XspTls]Mono.Security.Protocol.Tls.')
il = il.replace('.assembly extern mscorlib', '.assembly extern XspTls\n{\n  .ver 0:0:0:0\n}\n.assembly extern mscorlib', 1)
start = il.index('.assembly xsp4')
end = il.index('\n}', start)
il = il[:start] + re.sub(r'\n\s*\.publickey = \([^)]*\)', '', il[start:end], flags=re.S) + il[end:]
il = re.sub(r'\n\s*\.permissionset reqmin\s*\n\s*= \{[^\n]*\n', '\n', il)

names = [line.strip() for line in open(valuetypes) if line.strip()]
names += ['[XspTls]Mono.Security.Protocol.Tls.SecurityProtocolType',
          '[Mono.Security]Mono.Security.X509.Extensions.KeyUsages',
          '[Mono.Security]Mono.Security.X509.Extensions.NetscapeCertTypeExtension/CertTypes']
for name in sorted(names, key=len, reverse=True):
    il = re.sub(r'(?<!valuetype )' + re.escape(name) + r'(?![A-Za-z0-9_/`.])', 'valuetype ' + name, il)
# the generic classes and the TLS stand-in classes named without a keyword
il = re.sub(r'(?<!valuetype )(?<!class )(\[[A-Za-z0-9.]+\][A-Za-z0-9_.]+`[0-9]+<)', r'class \1', il)
il = re.sub(r'(?<!class )(\[XspTls\]Mono\.Security\.Protocol\.Tls\.(PrivateKeySelectionCallback|CertificateValidationCallback|SslServerStream|SslStreamBase)\b)', r'class \1', il)
open(target, 'w').write(il)
