#!/bin/sh
# Makes the test CSD pair for the VirtualXML stand-in in folder $1 (kept if both files exist):
#   CSD_EKU9003173C9.cer  DER X.509, subject x500UniqueIdentifier = EKU9003173C9,
#                         serial = ASCII "00001000000700000001" (its NoCertificado)
#   CSD_EKU9003173C9.key  DER PKCS#8, encrypted with the password 12345678a
set -e
d=${1:?usage: csd.sh FOLDER}
mkdir -p "$d"
[ -f "$d/CSD_EKU9003173C9.cer" ] && [ -f "$d/CSD_EKU9003173C9.key" ] && exit 0
t=$(mktemp -d)
openssl req -x509 -newkey rsa:2048 -noenc -keyout "$t/k.pem" -days 3650 -outform DER \
  -set_serial 0x3030303031303030303030373030303030303031 -out "$d/CSD_EKU9003173C9.cer" \
  -subj "/CN=ESCUELA KEMPER URGATE/O=ESCUELA KEMPER URGATE/C=MX/x500UniqueIdentifier=EKU9003173C9/OU=Pruebas" 2>/dev/null
openssl pkcs8 -topk8 -in "$t/k.pem" -outform DER -out "$d/CSD_EKU9003173C9.key" -passout pass:12345678a
rm -rf "$t"
