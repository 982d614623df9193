/* Shared helpers of the VirtualXML stand-in (VirtualXML.c, Servicios.c). */
#ifndef VIRTUALXML_H
#define VIRTUALXML_H
#include <stddef.h>
#include <stdint.h>
#include <openssl/x509.h>
#include <openssl/evp.h>

/* The stamp ledger, a plain-text file in the working folder. ProcesaDocumento appends one
   line per stamp; CancelaCFDI2022 rewrites a line's status when it cancels that stamp:
       UUID|EmisorRfc|ReceptorRfc|Total|Status
   UUID upper case, Total as written in the CFDI (e.g. 7000.00), Status Vigente or Cancelado. */
#define VX_LEDGER "timbres.txt"

/* malloc'ed UTF-8 copy of a NUL-terminated UTF-16 string (NULL gives ""); free() it. */
char *vx_utf8(const uint16_t *s);

/* Opens a CSD pair: cer = DER X.509 certificate, key = DER PKCS#8 private key encrypted with
   password; checks that the key belongs to the certificate and, when rfc is non-empty, that
   the certificate's subject carries that RFC (x500UniqueIdentifier "RFC" or "RFC / ...").
   Returns 0 and sets *cert, *pkey (caller frees with X509_free/EVP_PKEY_free); otherwise
   non-zero with *field the failing field ("Certificado", "LlavePrivada", "Password" or "Rfc")
   and msg the message (Spanish, NUL-terminated within msglen). */
int vx_load_csd(const char *cer, const char *key, const char *password, const char *rfc,
                X509 **cert, EVP_PKEY **pkey, const char **field, char *msg, size_t msglen);

#endif
