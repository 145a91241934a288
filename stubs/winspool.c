/* Stand-in for winspool.drv (the Windows print spooler) used when running/testing here under Mono; not
 * part of the program. Each raw job (the label's ZPL) is written to a file in $WISP_ETIQUETAS (default
 * /tmp/etiquetas), named <date>-<number>-<printer>.prn. Build: gcc -shared -fPIC -o libwinspool.so winspool.c */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef struct { const uint16_t *pDocName, *pOutputFile, *pDataType; } DOCINFOW;
typedef struct { char impresora[256]; char ruta[4096]; FILE *archivo; } Impresora;

/* UTF-16 (como Mono pasa las cadenas LPWStr) a UTF-8. */
static void a_utf8(const uint16_t *w, char *destino, size_t tam)
{
    size_t n = 0;
    for (; w && *w && n + 4 < tam; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) destino[n++] = (char)c;
        else if (c < 0x800) { destino[n++] = 0xC0 | (c >> 6); destino[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { destino[n++] = 0xE0 | (c >> 12); destino[n++] = 0x80 | ((c >> 6) & 0x3F); destino[n++] = 0x80 | (c & 0x3F); }
        else { destino[n++] = 0xF0 | (c >> 18); destino[n++] = 0x80 | ((c >> 12) & 0x3F); destino[n++] = 0x80 | ((c >> 6) & 0x3F); destino[n++] = 0x80 | (c & 0x3F); }
    }
    destino[n] = 0;
}

int OpenPrinterW(const uint16_t *nombre, void **manija, void *predeterminados)
{
    (void)predeterminados;
    Impresora *p;
    if (!nombre || !*nombre || !manija) { errno = EINVAL; return 0; }
    p = calloc(1, sizeof *p);
    if (!p) { errno = ENOMEM; return 0; }
    a_utf8(nombre, p->impresora, sizeof p->impresora);
    *manija = p;
    return 1;
}
int OpenPrinter(const uint16_t *nombre, void **manija, void *predeterminados) { return OpenPrinterW(nombre, manija, predeterminados); }

int StartDocPrinterW(void *manija, int nivel, DOCINFOW *doc)
{
    static int numero = 0;
    Impresora *p = manija;
    const char *carpeta = getenv("WISP_ETIQUETAS");
    char limpio[256], fecha[32];
    size_t i;
    time_t ahora = time(NULL);
    if (!p || nivel != 1 || !doc || p->archivo) { errno = EINVAL; return 0; }
    if (!carpeta || !*carpeta) carpeta = "/tmp/etiquetas";
    mkdir(carpeta, 0777);
    for (i = 0; p->impresora[i] && i < sizeof limpio - 1; i++)
        limpio[i] = (p->impresora[i] == '/' || p->impresora[i] == ' ') ? '_' : p->impresora[i];
    limpio[i] = 0;
    strftime(fecha, sizeof fecha, "%Y%m%d-%H%M%S", localtime(&ahora));
    snprintf(p->ruta, sizeof p->ruta, "%s/%s-%d-%d-%s.prn", carpeta, fecha, (int)getpid(), ++numero, limpio);
    p->archivo = fopen(p->ruta, "wb");
    return p->archivo != NULL;
}
int StartDocPrinter(void *manija, int nivel, DOCINFOW *doc) { return StartDocPrinterW(manija, nivel, doc); }

int StartPagePrinter(void *manija) { Impresora *p = manija; if (!p || !p->archivo) { errno = EINVAL; return 0; } return 1; }
int EndPagePrinter(void *manija) { Impresora *p = manija; if (!p || !p->archivo) { errno = EINVAL; return 0; } return 1; }

int WritePrinter(void *manija, const void *datos, int cuantos, int *escritos)
{
    Impresora *p = manija;
    if (!p || !p->archivo || cuantos < 0 || !escritos) { errno = EINVAL; return 0; }
    *escritos = (int)fwrite(datos, 1, (size_t)cuantos, p->archivo);
    return *escritos == cuantos;
}

int EndDocPrinter(void *manija)
{
    Impresora *p = manija;
    int ok;
    if (!p || !p->archivo) { errno = EINVAL; return 0; }
    ok = fclose(p->archivo) == 0;
    p->archivo = NULL;
    return ok;
}

int ClosePrinter(void *manija)
{
    Impresora *p = manija;
    if (!p) { errno = EINVAL; return 0; }
    if (p->archivo) fclose(p->archivo);
    free(p);
    return 1;
}
