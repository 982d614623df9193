/* Stand-in for the VirtualXML library (VirtualXML.dll), which can't be had: the document
   functions that Form1's seven document buttons call. It builds the CFDI 4.0 document (with
   the complements Pagos 2.0, Carta Porte 2.0 and Nomina 1.2) from the builder calls, seals it
   with the CSD pair through OpenSSL's libcrypto, and stands in for the stamping service: it
   adds a TimbreFiscalDigital 1.1 (random UUID; SelloSAT made with the same CSD, whose number
   is also NoCertificadoSAT) and records the stamp in the ledger VX_LEDGER.
   Strings come and go as UTF-16. Build: gcc -shared -fPIC -O2 -o libVirtualXML.so *.c -lcrypto */
#include <errno.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <openssl/bn.h>
#include <openssl/pkcs12.h>
#include <openssl/rand.h>
#include "VirtualXML.h"

typedef const uint16_t *S;

/* ---------- shared helpers (VirtualXML.h) ---------- */

char *vx_utf8(const uint16_t *s)
{
    size_t n = 0, o = 0;
    while (s && s[n]) n++;
    char *r = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) r[o++] = c;
        else if (c < 0x800) { r[o++] = 0xC0 | c >> 6; r[o++] = 0x80 | (c & 63); }
        else if (c < 0x10000) { r[o++] = 0xE0 | c >> 12; r[o++] = 0x80 | (c >> 6 & 63); r[o++] = 0x80 | (c & 63); }
        else { r[o++] = 0xF0 | c >> 18; r[o++] = 0x80 | (c >> 12 & 63); r[o++] = 0x80 | (c >> 6 & 63); r[o++] = 0x80 | (c & 63); }
    }
    r[o] = 0;
    return r;
}

static unsigned char *slurp(const char *path, long *n)
{
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    unsigned char *b = NULL;
    if (fseek(f, 0, SEEK_END) == 0 && (*n = ftell(f)) > 0 && fseek(f, 0, SEEK_SET) == 0
        && (b = malloc(*n)) && fread(b, 1, *n, f) != (size_t)*n) { free(b); b = NULL; errno = EIO; }
    if (!b && !errno) errno = EINVAL;
    fclose(f);
    return b;
}

static int fail(const char **field, const char *f, char *msg, size_t len, int code, const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(msg, len, fmt, ap);
    va_end(ap);
    *field = f;
    return code;
}

/* The certificate carries rfc when a subject x500UniqueIdentifier is "rfc" or "rfc / ...". */
static int has_rfc(X509 *c, const char *rfc)
{
    X509_NAME *nm = X509_get_subject_name(c);
    for (int i = -1; (i = X509_NAME_get_index_by_NID(nm, NID_x500UniqueIdentifier, i)) >= 0;) {
        unsigned char *u = NULL;
        if (ASN1_STRING_to_UTF8(&u, X509_NAME_ENTRY_get_data(X509_NAME_get_entry(nm, i))) < 0) continue;
        size_t k = strcspn((char *)u, " /");
        int ok = k == strlen(rfc) && !strncmp((char *)u, rfc, k);
        OPENSSL_free(u);
        if (ok) return 1;
    }
    return 0;
}

int vx_load_csd(const char *cer, const char *key, const char *password, const char *rfc,
                X509 **cert, EVP_PKEY **pkey, const char **field, char *msg, size_t msglen)
{
    long n = 0;
    const unsigned char *p;
    unsigned char *b;
    *cert = NULL; *pkey = NULL; errno = 0;
    if (!(b = slurp(cer, &n)))
        return fail(field, "Certificado", msg, msglen, 1, "No se puede leer el certificado %s: %s", cer, strerror(errno));
    p = b;
    X509 *c = d2i_X509(NULL, &p, n);
    free(b);
    if (!c) return fail(field, "Certificado", msg, msglen, 2, "El archivo %s no es un certificado X.509 (DER)", cer);
    errno = 0;
    if (!(b = slurp(key, &n))) {
        X509_free(c);
        return fail(field, "LlavePrivada", msg, msglen, 3, "No se puede leer la llave privada %s: %s", key, strerror(errno));
    }
    p = b;
    X509_SIG *sig = d2i_X509_SIG(NULL, &p, n);
    free(b);
    if (!sig) { X509_free(c); return fail(field, "LlavePrivada", msg, msglen, 4, "El archivo %s no es una llave privada PKCS#8 cifrada (DER)", key); }
    PKCS8_PRIV_KEY_INFO *inf = PKCS8_decrypt(sig, password ? password : "", password ? strlen(password) : 0);
    X509_SIG_free(sig);
    if (!inf) { X509_free(c); return fail(field, "Password", msg, msglen, 5, "La contraseña no abre la llave privada %s", key); }
    EVP_PKEY *k = EVP_PKCS82PKEY(inf);
    PKCS8_PRIV_KEY_INFO_free(inf);
    int r = 0;
    if (!k) r = fail(field, "LlavePrivada", msg, msglen, 6, "La llave privada %s no es válida", key);
    else if (X509_check_private_key(c, k) != 1)
        r = fail(field, "LlavePrivada", msg, msglen, 7, "La llave privada %s no corresponde al certificado %s", key, cer);
    else if (rfc && *rfc && !has_rfc(c, rfc))
        r = fail(field, "Rfc", msg, msglen, 8, "El certificado %s no pertenece al RFC %s", cer, rfc);
    if (r) { X509_free(c); EVP_PKEY_free(k); return r; }
    *cert = c; *pkey = k;
    return 0;
}

/* ---------- the document tree ---------- */

typedef struct N { char *name; int na; char **k, **v; struct N *kid, *next; } N;

typedef struct {
    N *root, *rel, *concepto, *pagos, *pago, *docto, *cp, *merc, *mercancia, *fig, *nom;
    char *log, *val[22];
    uint16_t *w[22];
} VX;

static char *dup(const char *s) { return strcpy(malloc(strlen(s) + 1), s); }

static N *child(N *p, const char *name)
{
    for (N *c = p ? p->kid : NULL; c; c = c->next) if (!strcmp(c->name, name)) return c;
    return NULL;
}

/* New child of p named name, placed before p's child named before (or last). */
static N *add(N *p, const char *name, const char *before)
{
    N *n = calloc(1, sizeof *n), **at = &p->kid;
    n->name = dup(name);
    while (*at && !(before && !strcmp((*at)->name, before))) at = &(*at)->next;
    n->next = *at;
    *at = n;
    return n;
}

static N *get(N *p, const char *name, const char *before)
{
    N *c = child(p, name);
    return c ? c : add(p, name, before);
}

static const char *at(N *n, const char *k)
{
    for (int i = 0; n && i < n->na; i++) if (!strcmp(n->k[i], k)) return n->v[i];
    return "";
}

static void set(N *n, const char *k, const char *v)
{
    for (int i = 0; i < n->na; i++)
        if (!strcmp(n->k[i], k)) { free(n->v[i]); n->v[i] = dup(v); return; }
    n->k = realloc(n->k, (n->na + 1) * sizeof *n->k);
    n->v = realloc(n->v, (n->na + 1) * sizeof *n->v);
    n->k[n->na] = dup(k);
    n->v[n->na++] = dup(v);
}

static void now(char *b) { time_t t = time(NULL); strftime(b, 20, "%Y-%m-%dT%H:%M:%S", localtime(&t)); }

/* Sets the space-separated attribute names from v[0], v[1], ... An empty value keeps the
   attribute's place but leaves it out of the XML; "%cb_date" becomes the current date-time.
   With v NULL it only reserves the places (fixing the order of the attributes). */
static void fill(N *n, const char *names, S *v)
{
    char k[64], d[20];
    for (int i = 0, m; sscanf(names, "%63s%n", k, &m) == 1; names += m, i++) {
        char *s = v ? vx_utf8(v[i]) : dup("");
        if (!strcmp(s, "%cb_date")) { now(d); free(s); s = dup(d); }
        if (v || !*at(n, k)) set(n, k, s);
        free(s);
    }
}

static void drop(N *n)
{
    while (n) {
        N *x = n->next;
        for (int i = 0; i < n->na; i++) { free(n->k[i]); free(n->v[i]); }
        free(n->k); free(n->v); free(n->name); drop(n->kid); free(n);
        n = x;
    }
}

/* ---------- text ---------- */

typedef struct { char *p; size_t n, c; } B;

static void put(B *b, const char *s, size_t n)
{
    if (b->n + n + 1 > b->c) b->p = realloc(b->p, b->c = (b->n + n + 1) * 2);
    memcpy(b->p + b->n, s, n);
    b->p[b->n += n] = 0;
}
static void puts_(B *b, const char *s) { put(b, s, strlen(s)); }

static int empty(N *n)
{
    for (int i = 0; i < n->na; i++) if (*n->v[i]) return 0;
    for (N *c = n->kid; c; c = c->next) if (!empty(c)) return 0;
    return 1;
}

static void xml(B *b, N *n, int d)
{
    int kids = 0;
    for (N *c = n->kid; c; c = c->next) kids |= !empty(c);
    put(b, "                                        ", 2 * d);
    puts_(b, "<"); puts_(b, n->name);
    for (int i = 0; i < n->na; i++) {
        if (!*n->v[i]) continue;
        puts_(b, " "); puts_(b, n->k[i]); puts_(b, "=\"");
        for (const char *s = n->v[i]; *s; s++) {
            const char *e = *s == '&' ? "&amp;" : *s == '<' ? "&lt;" : *s == '>' ? "&gt;" : *s == '"' ? "&quot;"
                          : *s == '\n' ? "&#xA;" : *s == '\r' ? "&#xD;" : *s == '\t' ? "&#x9;" : NULL;
            if (e) puts_(b, e); else put(b, s, 1);
        }
        puts_(b, "\"");
    }
    if (!kids) { puts_(b, "/>\n"); return; }
    puts_(b, ">\n");
    for (N *c = n->kid; c; c = c->next) if (!empty(c)) xml(b, c, d + 1);
    put(b, "                                        ", 2 * d);
    puts_(b, "</"); puts_(b, n->name); puts_(b, ">\n");
}

/* Cadena original: every attribute value in document order (namespace declarations and the
   comprobante's Sello and Certificado left out), whitespace collapsed, '|'-separated, between '||'. */
static void cad(B *b, N *n, N *root)
{
    if (root && !strcmp(n->name, "tfd:TimbreFiscalDigital")) return;
    for (int i = 0; i < n->na; i++) {
        const char *k = n->k[i], *s = n->v[i];
        if (!*s || !strncmp(k, "xmlns", 5) || !strncmp(k, "xsi:", 4)
            || (n == root && (!strcmp(k, "Sello") || !strcmp(k, "Certificado")))) continue;
        puts_(b, "|");
        for (int sp = 0, st = 0; *s; s++)
            if (strchr(" \t\r\n", *s)) sp = 1;
            else { if (sp && st) put(b, " ", 1); sp = 0; st = 1; put(b, s, 1); }
    }
    for (N *c = n->kid; c; c = c->next) cad(b, c, root);
}

static char *b64(const unsigned char *d, int n)
{
    char *r = malloc(4 * ((n + 2) / 3) + 1);
    EVP_EncodeBlock((unsigned char *)r, d, n);
    return r;
}

static char *sign(EVP_PKEY *k, const char *s)
{
    EVP_MD_CTX *c = EVP_MD_CTX_new();
    size_t n = 0;
    unsigned char *sig = NULL;
    char *r = NULL;
    if (EVP_DigestSignInit(c, NULL, EVP_sha256(), NULL, k) == 1
        && EVP_DigestSign(c, NULL, &n, (const unsigned char *)s, strlen(s)) == 1 && (sig = malloc(n))
        && EVP_DigestSign(c, sig, &n, (const unsigned char *)s, strlen(s)) == 1) r = b64(sig, n);
    free(sig);
    EVP_MD_CTX_free(c);
    return r;
}

/* NoCertificado: the serial's bytes when they are ASCII digits (as in the SAT's CSDs), else its hex. */
static char *cert_no(X509 *c)
{
    BIGNUM *bn = ASN1_INTEGER_to_BN(X509_get_serialNumber(c), NULL);
    int n = BN_num_bytes(bn), ok = n > 0;
    char *r = calloc(1, n + 1);
    BN_bn2bin(bn, (unsigned char *)r);
    for (int i = 0; i < n; i++) ok &= r[i] >= '0' && r[i] <= '9';
    if (!ok) { char *h = BN_bn2hex(bn); free(r); r = dup(h); OPENSSL_free(h); }
    BN_free(bn);
    return r;
}

/* ---------- log and calls ---------- */

static void logline(VX *x, const char *name, S *v, int n, const char *tail)
{
    FILE *f = x && x->log ? fopen(x->log, "a") : NULL;
    char d[20];
    if (!f) return;
    now(d);
    fprintf(f, "%s VirtualXML_%s(", d, name);
    for (int i = 0; i < n; i++) { char *s = vx_utf8(v[i]); fprintf(f, "%s%s", i ? "|" : "", s); free(s); }
    fprintf(f, ")%s\n", tail ? tail : "");
    fclose(f);
}

#define P1 S a1
#define P2 P1, S a2
#define P3 P2, S a3
#define P4 P3, S a4
#define P5 P4, S a5
#define P7 P5, S a6, S a7
#define P8 P7, S a8
#define P10 P8, S a9, S a10
#define P11 P10, S a11
#define P15 P11, S a12, S a13, S a14, S a15
#define P16 P15, S a16
#define P17 P16, S a17
#define P18 P17, S a18
#define P21 P18, S a19, S a20, S a21
#define P22 P21, S a22
#define V1 a1
#define V2 V1, a2
#define V3 V2, a3
#define V4 V3, a4
#define V5 V4, a5
#define V7 V5, a6, a7
#define V8 V7, a8
#define V10 V8, a9, a10
#define V11 V10, a11
#define V15 V11, a12, a13, a14, a15
#define V16 V15, a16
#define V17 V16, a17
#define V18 V17, a18
#define V21 V18, a19, a20, a21
#define V22 V21, a22
/* Exported builder: logs the call, then runs its body b_name(x, v); 0 = done. */
#define FN(name, n) static int b_##name(VX *x, S *v); \
    int VirtualXML_##name(VX *x, P##n) { S v[] = {V##n}; if (!x) return -1; logline(x, #name, v, n, NULL); return b_##name(x, v); } \
    static int b_##name(VX *x, S *v)

#define NS_CFDI "http://www.sat.gob.mx/cfd/4"
#define DOM "Calle NumeroExterior NumeroInterior Colonia Localidad Referencia Municipio Estado Pais CodigoPostal"
static const char *complements[][3] = {
    {"xmlns:pago20", "http://www.sat.gob.mx/Pagos20", "http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos20.xsd"},
    {"xmlns:cartaporte20", "http://www.sat.gob.mx/CartaPorte20", "http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte20.xsd"},
    {"xmlns:nomina12", "http://www.sat.gob.mx/nomina12", "http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd"}};

/* The complement node (once), its namespace declared on the comprobante. */
static N *complement(VX *x, int i, const char *name, const char *version)
{
    N *c = child(child(x->root, "cfdi:Complemento"), name);
    if (c) return c;
    set(x->root, complements[i][0], complements[i][1]);
    c = add(child(x->root, "cfdi:Complemento"), name, NULL);
    set(c, "Version", version);
    return c;
}

VX *VirtualXML_NewWithLog(S version, S logfile)
{
    VX *x = calloc(1, sizeof *x);
    S v[] = {version, logfile};
    x->log = vx_utf8(logfile);
    N *r = x->root = calloc(1, sizeof *r);
    r->name = dup("cfdi:Comprobante");
    set(r, "xmlns:cfdi", NS_CFDI);
    set(r, "xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");
    fill(r, "xmlns:pago20 xmlns:cartaporte20 xmlns:nomina12 xsi:schemaLocation Version", NULL);
    fill(r, "Version", v);
    fill(r, "Serie Folio Fecha Sello FormaPago NoCertificado Certificado CondicionesDePago SubTotal Descuento"
            " Moneda TipoCambio Total TipoDeComprobante Exportacion MetodoPago LugarExpedicion Confirmacion", NULL);
    add(r, "cfdi:InformacionGlobal", NULL);
    add(r, "cfdi:Emisor", NULL);
    fill(add(r, "cfdi:Receptor", NULL), "Rfc Nombre DomicilioFiscalReceptor ResidenciaFiscal NumRegIdTrib RegimenFiscalReceptor UsoCFDI", NULL);
    add(r, "cfdi:Conceptos", NULL);
    N *i = add(r, "cfdi:Impuestos", NULL);
    fill(i, "TotalImpuestosRetenidos TotalImpuestosTrasladados", NULL);
    add(i, "cfdi:Retenciones", NULL);
    add(i, "cfdi:Traslados", NULL);
    add(r, "cfdi:Complemento", NULL);
    logline(x, "NewWithLog", v, 2, NULL);
    return x;
}

void VirtualXML_Free(VX *x)
{
    if (!x) return;
    logline(x, "Free", NULL, 0, NULL);
    drop(x->root);
    for (int i = 0; i < 22; i++) { free(x->val[i]); free(x->w[i]); }
    free(x->log);
    free(x);
}

static const uint16_t hidden[] = {'*', '*', '*', 0}; /* passwords are not logged */

/* The stamping service's user: only logged, as nothing is sent to a service. */
int VirtualXML_SetVirtualPACInfo(VX *x, S user, S password)
{
    S v[] = {user, hidden};
    (void)password;
    if (!x) return -1;
    logline(x, "SetVirtualPACInfo", v, 2, NULL);
    return 0;
}

/* ---------- CFDI 4.0 ---------- */

FN(SetComprobanteInfo_cfdi40, 15)
{
    fill(x->root, "Serie Folio Fecha FormaPago CondicionesDePago SubTotal Descuento Moneda TipoCambio Total"
                  " TipoDeComprobante MetodoPago LugarExpedicion Confirmacion Exportacion", v);
    return 0;
}
FN(SetInformacionGlobal_cfdi40, 3) { fill(child(x->root, "cfdi:InformacionGlobal"), "Periodicidad Meses Año", v); return 0; }
FN(AddCfdiRelacionados_cfdi40, 11)
{
    fill(x->rel = add(x->root, "cfdi:CfdiRelacionados", "cfdi:Emisor"), "TipoRelacion", v);
    for (int i = 1; i <= 10; i++) fill(add(x->rel, "cfdi:CfdiRelacionado", NULL), "UUID", v + i);
    return 0;
}
FN(AddCfdiRelacionado_cfdi40, 1)
{
    if (!x->rel) return 2;
    fill(add(x->rel, "cfdi:CfdiRelacionado", NULL), "UUID", v);
    return 0;
}
FN(SetEmisorInfo_cfdi40, 4) { fill(child(x->root, "cfdi:Emisor"), "Rfc Nombre RegimenFiscal FacAtrAdquirente", v); return 0; }
FN(SetReceptorInfo_cfdi40, 7)
{
    fill(child(x->root, "cfdi:Receptor"), "Rfc Nombre ResidenciaFiscal NumRegIdTrib UsoCFDI DomicilioFiscalReceptor RegimenFiscalReceptor", v);
    return 0;
}
FN(AddConcepto_cfdi40, 10)
{
    N *c = x->concepto = add(child(x->root, "cfdi:Conceptos"), "cfdi:Concepto", NULL);
    fill(c, "ClaveProdServ NoIdentificacion Cantidad ClaveUnidad Unidad Descripcion ValorUnitario Importe Descuento ObjetoImp", v);
    N *i = add(c, "cfdi:Impuestos", NULL);
    add(i, "cfdi:Traslados", NULL);
    add(i, "cfdi:Retenciones", NULL);
    return 0;
}
static int concept_tax(VX *x, S *v, const char *group, const char *name)
{
    if (!x->concepto) return 2;
    fill(add(child(child(x->concepto, "cfdi:Impuestos"), group), name, NULL), "Base Impuesto TipoFactor TasaOCuota Importe", v);
    return 0;
}
FN(AddConceptoTraslado_cfdi40, 5) { return concept_tax(x, v, "cfdi:Traslados", "cfdi:Traslado"); }
FN(AddConceptoRetencion_cfdi40, 5) { return concept_tax(x, v, "cfdi:Retenciones", "cfdi:Retencion"); }
FN(SetImpuestosInfo_cfdi40, 2) { fill(child(x->root, "cfdi:Impuestos"), "TotalImpuestosTrasladados TotalImpuestosRetenidos", v); return 0; }
FN(AddTraslado_cfdi40, 5)
{
    N *t = add(child(child(x->root, "cfdi:Impuestos"), "cfdi:Traslados"), "cfdi:Traslado", NULL);
    fill(t, "Base", NULL);
    fill(t, "Impuesto TipoFactor TasaOCuota Importe Base", v);
    return 0;
}
FN(AddRetencion_cfdi40, 2)
{
    fill(add(child(child(x->root, "cfdi:Impuestos"), "cfdi:Retenciones"), "cfdi:Retencion", NULL), "Impuesto Importe", v);
    return 0;
}

/* ---------- Pagos 2.0 ---------- */

FN(SetPagos20, 11)
{
    x->pagos = complement(x, 0, "pago20:Pagos", "2.0");
    fill(get(x->pagos, "pago20:Totales", "pago20:Pago"), "TotalRetencionesIVA TotalRetencionesISR TotalRetencionesIEPS"
         " TotalTrasladosBaseIVA16 TotalTrasladosImpuestoIVA16 TotalTrasladosBaseIVA8 TotalTrasladosImpuestoIVA8"
         " TotalTrasladosBaseIVA0 TotalTrasladosImpuestoIVA0 TotalTrasladosBaseIVAExento MontoTotalPagos", v);
    return 0;
}
FN(Pagos20AddPago, 15)
{
    if (!x->pagos) return 2;
    fill(x->pago = add(x->pagos, "pago20:Pago", NULL), "FechaPago FormaDePagoP MonedaP TipoCambioP Monto NumOperacion"
         " RfcEmisorCtaOrd NomBancoOrdExt CtaOrdenante RfcEmisorCtaBen CtaBeneficiario TipoCadPago CertPago CadPago SelloPago", v);
    x->docto = NULL;
    return 0;
}
FN(Pagos20AddPagoDoctoRelacionado, 10)
{
    if (!x->pago) return 2;
    fill(x->docto = add(x->pago, "pago20:DoctoRelacionado", "pago20:ImpuestosP"), "IdDocumento Serie Folio MonedaDR"
         " EquivalenciaDR NumParcialidad ImpSaldoAnt ImpPagado ImpSaldoInsoluto ObjetoImpDR", v);
    return 0;
}
FN(Pagos20AddPagoDoctoRelacionadoTrasladoDR, 5)
{
    if (!x->docto) return 2;
    N *t = get(get(x->docto, "pago20:ImpuestosDR", NULL), "pago20:TrasladosDR", NULL);
    fill(add(t, "pago20:TrasladoDR", NULL), "BaseDR ImpuestoDR TipoFactorDR TasaOCuotaDR ImporteDR", v);
    return 0;
}
FN(Pagos20AddPagoImpuestosPTrasladoP, 5)
{
    if (!x->pago) return 2;
    N *t = get(get(x->pago, "pago20:ImpuestosP", NULL), "pago20:TrasladosP", NULL);
    fill(add(t, "pago20:TrasladoP", NULL), "BaseP ImpuestoP TipoFactorP TasaOCuotaP ImporteP", v);
    return 0;
}

/* ---------- Carta Porte 2.0 ---------- */

FN(SetCartaPorte20, 5)
{
    x->cp = complement(x, 1, "cartaporte20:CartaPorte", "2.0");
    fill(x->cp, "TranspInternac EntradaSalidaMerc PaisOrigenDestino ViaEntradaSalida TotalDistRec", v);
    get(x->cp, "cartaporte20:Ubicaciones", NULL);
    get(x->cp, "cartaporte20:Mercancias", NULL);
    get(x->cp, "cartaporte20:FiguraTransporte", NULL);
    return 0;
}
FN(CartaPorte20AddUbicacion, 22)
{
    if (!x->cp) return 2;
    N *u = add(child(x->cp, "cartaporte20:Ubicaciones"), "cartaporte20:Ubicacion", NULL);
    fill(u, "TipoUbicacion IDUbicacion RFCRemitenteDestinatario NombreRemitenteDestinatario NumRegIdTrib ResidenciaFiscal"
         " NumEstacion NombreEstacion NavegacionTrafico FechaHoraSalidaLlegada TipoEstacion DistanciaRecorrida", v);
    fill(add(u, "cartaporte20:Domicilio", NULL), DOM, v + 12);
    return 0;
}
FN(CartaPorte20SetMercancias, 5)
{
    if (!x->cp) return 2;
    fill(x->merc = child(x->cp, "cartaporte20:Mercancias"), "PesoBrutoTotal UnidadPeso PesoNetoTotal NumTotalMercancias CargoPorTasacion", v);
    return 0;
}
FN(CartaPorte20AddMercancia, 21)
{
    if (!x->merc) return 2;
    N *m = x->mercancia = add(x->merc, "cartaporte20:Mercancia", "cartaporte20:Autotransporte");
    fill(m, "BienesTransp ClaveSTCC Descripcion Cantidad ClaveUnidad Unidad Dimensiones MaterialPeligroso"
         " CveMaterialPeligroso Embalaje DescripEmbalaje PesoEnKg ValorMercancia Moneda FraccionArancelaria UUIDComercioExt", v);
    fill(add(m, "cartaporte20:DetalleMercancia", NULL), "UnidadPesoMerc PesoBruto PesoNeto PesoTara NumPiezas", v + 16);
    return 0;
}
FN(CartaPorte20AddMercanciaCantidadTransporta, 4)
{
    if (!x->mercancia) return 2;
    fill(add(x->mercancia, "cartaporte20:CantidadTransporta", "cartaporte20:DetalleMercancia"), "Cantidad IDOrigen IDDestino CvesTransporte", v);
    return 0;
}
FN(CartaPorte20SetMercanciasAutotransporte, 16)
{
    if (!x->merc) return 2;
    N *a = get(x->merc, "cartaporte20:Autotransporte", NULL);
    fill(a, "PermSCT NumPermisoSCT", v);
    fill(get(a, "cartaporte20:IdentificacionVehicular", NULL), "ConfigVehicular PlacaVM AnioModeloVM", v + 2);
    fill(get(a, "cartaporte20:Seguros", NULL), "AseguraRespCivil PolizaRespCivil AseguraMedAmbiente PolizaMedAmbiente"
         " AseguraCarga PolizaCarga PrimaSeguro", v + 5);
    N *r = get(a, "cartaporte20:Remolques", NULL);
    fill(add(r, "cartaporte20:Remolque", NULL), "SubTipoRem Placa", v + 12);
    fill(add(r, "cartaporte20:Remolque", NULL), "SubTipoRem Placa", v + 14);
    return 0;
}
FN(CartaPorte20AddFiguraTransporteTiposFigura, 17)
{
    if (!x->cp) return 2;
    N *f = x->fig = add(child(x->cp, "cartaporte20:FiguraTransporte"), "cartaporte20:TiposFigura", NULL);
    fill(f, "TipoFigura RFCFigura NumLicencia NombreFigura NumRegIdTribFigura ResidenciaFiscalFigura", v);
    fill(add(f, "cartaporte20:PartesTransporte", NULL), "ParteTransporte", v + 6);
    fill(add(f, "cartaporte20:Domicilio", NULL), DOM, v + 7);
    return 0;
}
FN(CartaPorte20AddFiguraTransporteTiposFiguraPartesTransporte, 1)
{
    if (!x->fig) return 2;
    fill(add(x->fig, "cartaporte20:PartesTransporte", "cartaporte20:Domicilio"), "ParteTransporte", v);
    return 0;
}

/* ---------- Nomina 1.2 ---------- */

FN(SetNomina12, 8)
{
    N *n = x->nom = complement(x, 2, "nomina12:Nomina", "1.2");
    fill(n, "TipoNomina FechaPago FechaInicialPago FechaFinalPago", NULL);
    fill(n, "TipoNomina FechaInicialPago FechaFinalPago FechaPago NumDiasPagados TotalPercepciones TotalDeducciones TotalOtrosPagos", v);
    const char *kids[] = {"Emisor", "Receptor", "Percepciones", "Deducciones", "OtrosPagos"};
    char k[40];
    for (int i = 0; i < 5; i++) { snprintf(k, sizeof k, "nomina12:%s", kids[i]); get(n, k, NULL); }
    return 0;
}
FN(Nomina12SetEmisor, 5)
{
    if (!x->nom) return 2;
    N *e = child(x->nom, "nomina12:Emisor");
    fill(e, "Curp RegistroPatronal RfcPatronOrigen", v);
    fill(get(e, "nomina12:EntidadSNCF", NULL), "OrigenRecurso MontoRecursoPropio", v + 3);
    return 0;
}
FN(Nomina12SetReceptor, 18)
{
    if (!x->nom) return 2;
    fill(child(x->nom, "nomina12:Receptor"), "Curp NumSeguridadSocial FechaInicioRelLaboral Antigüedad TipoContrato"
         " Sindicalizado TipoJornada TipoRegimen NumEmpleado Departamento Puesto RiesgoPuesto PeriodicidadPago Banco"
         " CuentaBancaria SalarioBaseCotApor SalarioDiarioIntegrado ClaveEntFed", v);
    return 0;
}
FN(Nomina12SetPercepciones, 5)
{
    if (!x->nom) return 2;
    fill(child(x->nom, "nomina12:Percepciones"), "TotalSueldos TotalSeparacionIndemnizacion TotalJubilacionPensionRetiro TotalGravado TotalExento", v);
    return 0;
}
FN(Nomina12AddPercepcion, 11)
{
    if (!x->nom) return 2;
    N *p = add(child(x->nom, "nomina12:Percepciones"), "nomina12:Percepcion", NULL);
    fill(p, "TipoPercepcion Clave Concepto ImporteGravado ImporteExento", v);
    fill(add(p, "nomina12:AccionesOTitulos", NULL), "ValorMercado PrecioAlOtorgarse", v + 5);
    fill(add(p, "nomina12:HorasExtra", NULL), "Dias TipoHoras HorasExtra ImportePagado", v + 7);
    return 0;
}
FN(Nomina12SetDeducciones, 2)
{
    if (!x->nom) return 2;
    fill(child(x->nom, "nomina12:Deducciones"), "TotalOtrasDeducciones TotalImpuestosRetenidos", v);
    return 0;
}
FN(Nomina12AddDeduccion, 4)
{
    if (!x->nom) return 2;
    fill(add(child(x->nom, "nomina12:Deducciones"), "nomina12:Deduccion", NULL), "TipoDeduccion Clave Concepto Importe", v);
    return 0;
}
FN(Nomina12AddOtroPago, 8)
{
    if (!x->nom) return 2;
    N *o = add(child(x->nom, "nomina12:OtrosPagos"), "nomina12:OtroPago", NULL);
    fill(o, "TipoOtroPago Clave Concepto Importe", v);
    N *s = add(o, "nomina12:SubsidioAlEmpleo", NULL);
    fill(add(o, "nomina12:CompensacionSaldosAFavor", NULL), "SaldoAFavor Año RemanenteSalFav", v + 4);
    fill(s, "SubsidioCausado", v + 7);
    return 0;
}

/* ---------- sealing and the stamping stand-in ---------- */

static int failed(VX *x, const char *field, const char *msg, int code)
{
    free(x->val[1]); free(x->val[2]);
    x->val[1] = dup(field);
    x->val[2] = dup(msg);
    char t[600];
    snprintf(t, sizeof t, " -> %d %s: %s", code, field, msg);
    logline(x, "ProcesaDocumento", NULL, 0, t);
    return code;
}

int VirtualXML_ProcesaDocumento(VX *x, S cer, S key, S password, S xmlfile)
{
    if (!x) return -1;
    S a[] = {cer, key, hidden, xmlfile};
    char *c = vx_utf8(cer), *k = vx_utf8(key), *p = vx_utf8(password), *f = vx_utf8(xmlfile), msg[512], d[20], u[37];
    const char *field = "", *rfc = at(child(x->root, "cfdi:Emisor"), "Rfc");
    X509 *crt = NULL;
    EVP_PKEY *pk = NULL;
    unsigned char r[16], *der = NULL;
    B cadena = {0}, tc = {0}, doc = {0};
    N *t = NULL, *root = x->root;
    int e = 0;
    for (int i = 0; i < 22; i++) { free(x->val[i]); x->val[i] = NULL; free(x->w[i]); x->w[i] = NULL; }
    logline(x, "ProcesaDocumento", a, 4, NULL);
    if (!*rfc) { e = failed(x, "Emisor", "Falta el RFC del emisor (SetEmisorInfo_cfdi40)", 10); goto out; }
    if ((e = vx_load_csd(c, k, p, rfc, &crt, &pk, &field, msg, sizeof msg))) { e = failed(x, field, msg, e); goto out; }

    /* the seal */
    B sl = {0};
    puts_(&sl, NS_CFDI " http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd");
    for (int i = 0; i < 3; i++)
        if (*at(root, complements[i][0])) { puts_(&sl, " "); puts_(&sl, complements[i][1]); puts_(&sl, " "); puts_(&sl, complements[i][2]); }
    set(root, "xsi:schemaLocation", sl.p);
    free(sl.p);
    char *no = cert_no(crt), *certb64, *sello, *sellosat;
    int n = i2d_X509(crt, &der);
    set(root, "NoCertificado", no);
    set(root, "Certificado", certb64 = b64(der, n));
    cad(&cadena, root, root);
    puts_(&cadena, "||");
    memmove(cadena.p + 1, cadena.p, cadena.n + 1);
    cadena.p[0] = '|';
    sello = sign(pk, cadena.p);
    if (!sello) { e = failed(x, "Sello", "No se pudo firmar la cadena original", 11); goto seal_out; }
    set(root, "Sello", sello);

    /* the stamp */
    RAND_bytes(r, 16);
    r[6] = (r[6] & 0x0F) | 0x40;
    r[8] = (r[8] & 0x3F) | 0x80;
    for (int i = 0, o = 0; i < 16; i++) o += sprintf(u + o, "%s%02X", i == 4 || i == 6 || i == 8 || i == 10 ? "-" : "", r[i]);
    now(d);
    t = get(child(root, "cfdi:Complemento"), "tfd:TimbreFiscalDigital", NULL);
    set(t, "xmlns:tfd", "http://www.sat.gob.mx/TimbreFiscalDigital");
    set(t, "xsi:schemaLocation", "http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd");
    set(t, "Version", "1.1");
    set(t, "UUID", u);
    set(t, "FechaTimbrado", d);
    set(t, "RfcProvCertif", "AAA010101AAA"); /* the SAT's generic RFC: a stand-in provider */
    set(t, "SelloCFD", sello);
    set(t, "NoCertificadoSAT", no);
    set(t, "SelloSAT", "");
    puts_(&tc, "|");
    cad(&tc, t, NULL);
    puts_(&tc, "||");
    if (!(sellosat = sign(pk, tc.p))) { e = failed(x, "SelloSAT", "No se pudo firmar el timbre", 12); goto seal_out; }
    set(t, "SelloSAT", sellosat);
    free(sellosat);

    puts_(&doc, "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n");
    xml(&doc, root, 0);
    FILE *o = fopen(f, "wb");
    if (!o || fwrite(doc.p, 1, doc.n, o) != doc.n) {
        snprintf(msg, sizeof msg, "No se puede escribir %s: %s", f, strerror(errno));
        e = failed(x, "ArchivoXML", msg, 13);
    }
    if (o && fclose(o) && !e) e = failed(x, "ArchivoXML", "Error al cerrar el XML", 13);
    FILE *l = e ? NULL : fopen(VX_LEDGER, "a");
    if (!e && !l) e = failed(x, "Timbre", "No se puede escribir el registro de timbres " VX_LEDGER, 14);
    if (l) {
        fprintf(l, "%s|%s|%s|%s|Vigente\n", u, rfc, at(child(root, "cfdi:Receptor"), "Rfc"), at(root, "Total"));
        fclose(l);
    }
    if (!e) {
        const char *vals[22] = {NULL, u, d, at(t, "RfcProvCertif"), sello, no, at(t, "SelloSAT"), tc.p, cadena.p, no,
            certb64, at(root, "Fecha"), at(root, "Serie"), at(root, "Folio"), rfc, at(child(root, "cfdi:Receptor"), "Rfc"),
            at(root, "SubTotal"), at(root, "Total"), at(root, "TipoDeComprobante"), at(root, "Moneda"), f, doc.p};
        for (int i = 1; i <= 21; i++) x->val[i] = dup(vals[i]);
        snprintf(msg, sizeof msg, " -> 0 UUID %s", u);
        logline(x, "ProcesaDocumento", NULL, 0, msg);
    }
seal_out:
    free(no); free(certb64); free(sello);
out:
    free(c); free(k); free(p); free(f); free(cadena.p); free(tc.p); free(doc.p);
    OPENSSL_free(der);
    X509_free(crt);
    EVP_PKEY_free(pk);
    return e;
}

/* Value i (1..21, see the README) as UTF-16, owned by the handle until VirtualXML_Free. */
uint16_t *VirtualXML_GetValue(VX *x, int i)
{
    static uint16_t none[1];
    if (!x || i < 1 || i > 21 || !x->val[i]) return none;
    if (!x->w[i]) {
        const unsigned char *s = (const unsigned char *)x->val[i];
        uint16_t *w = x->w[i] = malloc((strlen(x->val[i]) + 1) * sizeof *w), *o = w;
        while (*s) {
            uint32_t c = *s++;
            int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
            if (more) c &= 0x3F >> more;
            while (more-- && (*s & 0xC0) == 0x80) c = c << 6 | (*s++ & 0x3F);
            if (c >= 0x10000) { c -= 0x10000; *o++ = 0xD800 | c >> 10; c = 0xDC00 | (c & 0x3FF); }
            *o++ = c;
        }
        *o = 0;
    }
    return x->w[i];
}
