/* Part of the stand-in for the VirtualXML native library, standing in for its services (the
 * stamping provider's and the tax authority's, not rebuilt): answers come from the stamp ledger
 * VX_LEDGER in the working folder and from contribuyentes.txt beside this library. Each call
 * writes the .ini and .log it is given; the cer/key/password of Valida and Consulta are unused.
 * Cancela: 201 cancelled, 202 already cancelled, 205 UUID unknown for the emisor,
 *          301 request incomplete, 302 CSD not opened, 303 ledger not written.
 * GetStatus: 2 valid and cancellable, -1 cancelled, -2 not found, -3 failed to work.
 * Valida: 0 all equal, 1 found with differences; Valida and Consulta: 0 found, -1 empty token,
 *          -2 RFC not listed, -3 list unreadable, -4 RFC missing, -5 file not written. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <math.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include "VirtualXML.h"

typedef const uint16_t *W;
#define FREE_ALL(...) do { char *a_[] = {__VA_ARGS__}; \
    for (size_t i_ = 0; i_ < sizeof a_ / sizeof *a_; i_++) free(a_[i_]); } while (0)

static void now(char *b) { time_t t = time(NULL); strftime(b, 32, "%Y-%m-%dT%H:%M:%S", localtime(&t)); }

static char *slurp(const char *path) /* whole file, or NULL */
{
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    rewind(f);
    char *s = malloc(n + 1);
    s[fread(s, 1, n, f)] = 0;
    fclose(f);
    return s;
}

static char *trim(char *s)
{
    while (*s == ' ' || *s == '\t') s++;
    char *e = s + strlen(s);
    while (e > s && strchr(" \t\r\n", e[-1])) *--e = 0;
    return s;
}

static int split(char *line, char **f, int n) /* at '|', trimmed; returns the count */
{
    int k = 0;
    for (char *tok; k < n && (tok = strsep(&line, "|"));) f[k++] = trim(tok);
    return k;
}

static void say(FILE *log, const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    if (log) vfprintf(log, fmt, ap), fputc('\n', log);
    va_end(ap);
}

static int same_total(const char *a, const char *b)
{
    char *ea, *eb;
    double x = strtod(a, &ea), y = strtod(b, &eb);
    return ea != a && eb != b && !*ea && !*eb && fabs(x - y) < 0.005;
}

int VirtualXML_CancelaCFDI2022(W user, W rfcEmisor, W motivo, W uuid, W folioSustitucion, W cer,
                               W key, W password, W environment, W iniFile, W logFile)
{
    char *u = vx_utf8(user), *rfc = vx_utf8(rfcEmisor), *mot = vx_utf8(motivo), *id = vx_utf8(uuid),
         *fol = vx_utf8(folioSustitucion), *c = vx_utf8(cer), *k = vx_utf8(key), *pw = vx_utf8(password),
         *env = vx_utf8(environment), *ini = vx_utf8(iniFile), *lg = vx_utf8(logFile);
    char date[32], msg[512], *ledger = NULL, *out = NULL, *o;
    const char *field = "", *status = "Error";
    int code = 301;
    X509 *x = NULL;
    EVP_PKEY *pk = NULL;
    FILE *log = fopen(lg, "w"), *f;
    now(date);
    say(log, "%s CancelaCFDI2022 usuario=%s emisor=%s motivo=%s uuid=%s folioSustitucion=%s ambiente=%s",
        date, u, rfc, mot, id, fol, env);
    snprintf(msg, sizeof msg, "Faltan usuario, emisor, UUID, motivo 01 a 04 o el folio del 01");
    if (!*u || !*rfc || !*id || strlen(mot) != 2 || mot[0] != '0' || mot[1] < '1' || mot[1] > '4'
        || (mot[1] == '1' && !*fol))
        say(log, "Solicitud incompleta");
    else if (vx_load_csd(c, k, pw, rfc, &x, &pk, &field, msg, sizeof msg)) {
        code = 302;
        say(log, "CSD no abierto, campo %s", field);
    } else {
        code = 205, status = "No encontrado";
        snprintf(msg, sizeof msg, "El UUID %s no existe para el emisor %s", id, rfc);
        ledger = slurp(VX_LEDGER);
        o = out = malloc((ledger ? strlen(ledger) : 0) + 16);
        for (char *line, *rest = ledger; ledger && (line = strsep(&rest, "\n"));) {
            char copy[1024], *v[5];
            snprintf(copy, sizeof copy, "%s", line);
            if (code == 205 && split(copy, v, 5) == 5 && !strcasecmp(v[0], id) && !strcasecmp(v[1], rfc)) {
                if (!strcasecmp(v[4], "Cancelado")) {
                    code = 202, status = "Previamente cancelado";
                    snprintf(msg, sizeof msg, "El UUID %s ya estaba cancelado", id);
                } else {
                    code = 201, status = "Cancelado";
                    snprintf(msg, sizeof msg, "Solicitud de cancelacion recibida, UUID %s cancelado", id);
                    o += sprintf(o, "%s|%s|%s|%s|Cancelado\n", v[0], v[1], v[2], v[3]);
                    continue;
                }
            }
            if (*trim(line)) o += sprintf(o, "%s\n", line);
        }
        if (code == 201) {
            FILE *w = fopen(VX_LEDGER ".tmp", "w");
            int ok = w && fwrite(out, 1, o - out, w) == (size_t)(o - out);
            if ((w && fclose(w)) || !ok || rename(VX_LEDGER ".tmp", VX_LEDGER)) {
                code = 303, status = "Error";
                snprintf(msg, sizeof msg, "No se pudo escribir %s", VX_LEDGER);
            }
        }
    }
    say(log, "Codigo %d: %s", code, msg);
    if ((f = fopen(ini, "w"))) {
        fprintf(f, "[Cancelacion]\nUUID=%s\nEstatus=%s\nFecha=%s\nCodigo=%d\nMensaje=%s\n", id, status, date, code, msg);
        fclose(f);
    } else say(log, "No se pudo escribir %s", ini);
    if (log) fclose(log);
    X509_free(x), EVP_PKEY_free(pk);
    FREE_ALL(u, rfc, mot, id, fol, c, k, pw, env, ini, lg, ledger, out);
    return code;
}

int VirtualXML_GetStatusCFDI(W user, W rfcEmisor, W rfcReceptor, W total, W uuid, W iniFile,
                             W logFile, W extra)
{
    char *u = vx_utf8(user), *em = vx_utf8(rfcEmisor), *re = vx_utf8(rfcReceptor), *t = vx_utf8(total),
         *id = vx_utf8(uuid), *ini = vx_utf8(iniFile), *lg = vx_utf8(logFile), *ledger = NULL, date[32];
    const char *state = "No Encontrado", *cancel = "", *why = "Ningun timbre coincide";
    int code = -2;
    FILE *log = fopen(lg, "w"), *f;
    now(date);
    say(log, "%s GetStatusCFDI usuario=%s emisor=%s receptor=%s total=%s uuid=%s", date, u, em, re, t, id);
    if (!*u || !*em || !*re || !*t || !*id)
        code = -3, state = "Error", why = "Faltan datos";
    else
        for (char *line, *rest = ledger = slurp(VX_LEDGER); ledger && (line = strsep(&rest, "\n"));) {
            char *v[5];
            if (split(line, v, 5) == 5 && !strcasecmp(v[0], id) && !strcasecmp(v[1], em)
                && !strcasecmp(v[2], re) && same_total(v[3], t)) {
                int no = !strcasecmp(v[4], "Cancelado");
                code = no ? -1 : 2, state = no ? "Cancelado" : "Vigente", why = state;
                cancel = no ? "" : "Cancelable sin aceptacion";
                break;
            }
        }
    if ((f = fopen(ini, "w"))) {
        fprintf(f, "[Estatus]\nUUID=%s\nEstado=%s\nEsCancelable=%s\nCodigo=%d\nFecha=%s\n", id, state, cancel, code, date);
        fclose(f);
    } else
        code = -3, why = "No se pudo escribir el .ini";
    say(log, "Codigo %d: %s", code, why);
    if (log) fclose(log);
    FREE_ALL(u, em, re, t, id, ini, lg, ledger);
    return code;
}

/* Finds rfc in contribuyentes.txt beside this library: 0 with v = RFC, name, regime, postcode
 * (pointing into *buf), -2 not listed, -3 list unreadable. */
static int lookup(const char *rfc, char **buf, char **v, FILE *log)
{
    Dl_info info;
    char path[4096] = "contribuyentes.txt", *slash;
    if (dladdr((void *)lookup, &info) && info.dli_fname && (slash = strrchr(info.dli_fname, '/')))
        snprintf(path, sizeof path, "%.*s/contribuyentes.txt", (int)(slash - info.dli_fname), info.dli_fname);
    if (!(*buf = slurp(path))) {
        say(log, "No se pudo leer la lista de contribuyentes %s", path);
        return -3;
    }
    for (char *line, *rest = *buf; (line = strsep(&rest, "\n"));)
        if (*line != '#' && split(line, v, 4) == 4 && !strcasecmp(v[0], rfc)) return 0;
    say(log, "No hay datos fiscales del RFC %s", rfc);
    return -2;
}

static int datos(int validate, W token, W service, W rfcEmisor, W rfc, W name, W regime,
                 W postcode, W iniFile, W logFile)
{
    char *tk = vx_utf8(token), *sv = vx_utf8(service), *em = vx_utf8(rfcEmisor), *r = vx_utf8(rfc),
         *nm = vx_utf8(name), *rg = vx_utf8(regime), *cp = vx_utf8(postcode), *ini = vx_utf8(iniFile),
         *lg = vx_utf8(logFile), *buf = NULL, *v[4], date[32];
    const char *lab[] = {"Nombre", "RegimenFiscal", "CodigoPostal"};
    char *given[] = {trim(nm), trim(rg), trim(cp)};
    int code;
    FILE *log = fopen(lg, "w"), *f;
    now(date);
    say(log, "%s %s servicio=%s emisor=%s rfc=%s", date,
        validate ? "MicroValidaDatosFiscales" : "MicroConsultaDatosFiscales", sv, em, r);
    if (validate) say(log, "Datos proporcionados: Nombre=%s RegimenFiscal=%s CodigoPostal=%s", nm, rg, cp);
    remove(ini);
    if (!*tk) {
        code = -1;
        say(log, "Token vacio: acceso denegado");
    } else if (!*trim(r)) {
        code = -4;
        say(log, "Falta el RFC");
    } else if (!(code = lookup(r, &buf, v, log))) {
        for (int i = 0; validate && i < 3; i++)
            if (i ? strcmp(given[i], v[i + 1]) : strcasecmp(given[i], v[i + 1])) {
                if (!code) say(log, "Diferencias con los datos registrados:");
                say(log, "%s: proporcionado \"%s\", registrado \"%s\"", lab[i], given[i], v[i + 1]);
                code = 1;
            }
        if ((f = fopen(ini, "w"))) {
            fprintf(f, "[DatosFiscales]\nRfc=%s\nNombre=%s\nRegimenFiscal=%s\nCodigoPostal=%s\n", v[0], v[1], v[2], v[3]);
            fclose(f);
            say(log, "%s", code ? "Datos distintos de los registrados" : validate ? "Datos validados" : "Datos encontrados");
        } else {
            code = -5;
            say(log, "No se pudo escribir %s", ini);
        }
    }
    say(log, "Codigo %d", code);
    if (log) fclose(log);
    else if (code >= 0) code = -5;
    FREE_ALL(tk, sv, em, r, nm, rg, cp, ini, lg, buf);
    return code;
}

int VirtualXML_MicroValidaDatosFiscales(W token, W service, W rfcEmisor, W rfc, W name, W regime,
                                        W postcode, W cer, W key, W password, W iniFile, W logFile, W extra)
{
    return datos(1, token, service, rfcEmisor, rfc, name, regime, postcode, iniFile, logFile);
}

int VirtualXML_MicroConsultaDatosFiscales(W token, W service, W rfcEmisor, W rfc, W cer, W key,
                                          W password, W iniFile, W logFile, W extra)
{
    return datos(0, token, service, rfcEmisor, rfc, NULL, NULL, NULL, iniFile, logFile);
}
