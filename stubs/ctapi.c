/*
 * Stand-in for the card terminals' CT-API DLLs: built with -DORGA it stands
 * in for CTORG32.dll (Orga 920 M, mod_ctApi_Orga920M.vb), without it for
 * CTPCSC31.dll (SDIO 11, mod_ctApi_SDIO11.vb).
 *
 * The inserted card comes from the folder named by CTAPI_CARD:
 *   KVK.txt              -> KVK (memory card): lines "tag=value", hex tag 80..90, value UTF-8
 *   EF_PD.xml, EF_VD.xml -> eGK (processor card), EF_GVD.xml optional; an
 *                           empty EF_VD.xml gives an empty EF.VD
 * It is taken when REQUEST ICC looks for a card and stays in until EJECT ICC;
 * after that there is no card until the next CT_init. A terminal stays open
 * from CT_init to CT_close. The Orga 920 M answers only at its serial port,
 * the one named "ORGA 900 USB (COMn)" in WMI_SERIALPORTS.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <sys/stat.h>
#include <zlib.h>

#ifdef ORGA
typedef int CTN;                /* ctn, pn: Int32 */
typedef unsigned char ADDR;     /* dad, sad: Byte */
#define TERMINAL_ID "DEORGMCT9 V 3.0EGK 900"    /* manufacturer, type, version, extra */
#else
typedef short CTN;              /* ctn, pn: Short */
typedef short ADDR;             /* dad, sad: Short */
#define TERMINAL_ID "DESCMSDI01V 1.2"
#endif

#define OK 0
#define ERR_INVALID -1
#define ERR_CT -8
#define ERR_TRANS -10
#define ERR_MEMORY -11

enum { NO_CARD, KVK, EGK };

struct ef {
    int sfi;
    unsigned char *data;
    long size;
};

static int opened, ejected;
static int card;                /* NO_CARD, KVK or EGK */
static struct ef ef[3];         /* KVK: its data; eGK: EF.PD, EF.VD, EF.StatusVD */
static int app;                 /* the card's application is selected */
static struct ef *current;      /* current file */

static unsigned char out[65536 + 64];   /* response being built */
static long n;

static void put(int b)
{
    out[n++] = (unsigned char)b;
}

/* Whole file dir/name, NULL if there is none. */
static unsigned char *read_file(const char *dir, const char *name, long *size)
{
    char path[4096];
    unsigned char *buf;
    FILE *f;

    snprintf(path, sizeof path, "%s/%s", dir, name);
    f = fopen(path, "rb");
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    *size = ftell(f);
    rewind(f);
    buf = malloc(*size + 1);
    *size = fread(buf, 1, *size, f);
    buf[*size] = 0;
    fclose(f);
    return buf;
}

/* gzip data of in[0..len-1]; its length goes to *gzlen. */
static unsigned char *gzip(const unsigned char *in, long len, long *gzlen)
{
    z_stream z;
    unsigned char *buf;

    memset(&z, 0, sizeof z);
    deflateInit2(&z, Z_BEST_COMPRESSION, Z_DEFLATED, 15 + 16, 8, Z_DEFAULT_STRATEGY);
    buf = malloc(deflateBound(&z, len));
    z.next_in = (unsigned char *)in;
    z.avail_in = len;
    z.next_out = buf;
    z.avail_out = deflateBound(&z, len);
    deflate(&z, Z_FINISH);
    *gzlen = z.total_out;
    deflateEnd(&z);
    return buf;
}

/* One character of UTF-8 text s in the 7-bit DIN 66003 code; advances s. */
static int din66003(const unsigned char **s)
{
    static const char latin1[] = "\xC4\xE4\xD6\xF6\xDC\xFC\xDF";
    static const char din[] = "[{\\|]}~";
    const unsigned char *p = *s;
    int c = *p++;
    const char *hit;

    if ((c & 0xE0) == 0xC0 && (*p & 0xC0) == 0x80)      /* two-byte sequence */
        c = ((c & 0x1F) << 6) | (*p++ & 0x3F);
    while ((*p & 0xC0) == 0x80)
        p++;
    *s = p;
    if (c < 0x80)
        return c;
    hit = memchr(latin1, c, 7);
    return hit ? din[hit - latin1] : '?';
}

/* KVK.txt -> tag, length, value ... then 8E 01 and the XOR of all bytes before it. */
static int load_kvk(const char *dir)
{
    unsigned char buf[1024], *len, x = 0;
    const unsigned char *v;
    char line[256];
    unsigned int tag;
    long i, k = 0;
    char path[4096];
    FILE *f;

    snprintf(path, sizeof path, "%s/KVK.txt", dir);
    f = fopen(path, "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f) && k < (long)sizeof buf - 260) {
        line[strcspn(line, "\r\n")] = 0;
        if (sscanf(line, "%x=", &tag) != 1 || !strchr(line, '='))
            continue;
        buf[k++] = tag;
        len = &buf[k++];
        for (v = (unsigned char *)strchr(line, '=') + 1; *v;)
            buf[k++] = din66003(&v);
        *len = &buf[k] - len - 1;
    }
    fclose(f);
    buf[k++] = 0x8E;
    buf[k++] = 1;
    for (i = 0; i < k; i++)
        x ^= buf[i];
    buf[k++] = x;

    ef[0].sfi = 0;
    ef[0].size = k;
    ef[0].data = malloc(k);
    memcpy(ef[0].data, buf, k);
    return 1;
}

/*
 * EF.PD: 2-byte big-endian length of the gzip data, then the gzipped EF_PD.xml.
 * EF.VD: offsets of the first and last byte of VD and of GVD (2 bytes each,
 * big-endian, FFFF FFFF without GVD), then the gzipped EF_VD.xml and EF_GVD.xml.
 * EF.StatusVD: '0' (no update pending), time stamp of EF_VD.xml, 10 zero bytes.
 */
static int load_egk(const char *dir)
{
    unsigned char *pd, *vd, *gvd, *zpd, *zvd, *zgvd = NULL, *p;
    long npd, nvd, ngvd, zn_pd, zn_vd, zn_gvd = 0;
    char path[4096];
    struct stat st;

    pd = read_file(dir, "EF_PD.xml", &npd);
    vd = read_file(dir, "EF_VD.xml", &nvd);
    gvd = read_file(dir, "EF_GVD.xml", &ngvd);
    if (!pd || !vd) {
        free(pd);
        free(vd);
        free(gvd);
        return 0;
    }
    zpd = gzip(pd, npd, &zn_pd);
    zvd = gzip(vd, nvd, &zn_vd);
    if (gvd)
        zgvd = gzip(gvd, ngvd, &zn_gvd);

    ef[0].sfi = 1;
    ef[0].size = 2 + zn_pd;
    p = ef[0].data = malloc(ef[0].size);
    p[0] = zn_pd >> 8;
    p[1] = zn_pd;
    memcpy(p + 2, zpd, zn_pd);

    ef[1].sfi = 2;
    ef[1].size = 8 + zn_vd + zn_gvd;
    p = ef[1].data = malloc(ef[1].size);
    p[0] = 0;
    p[1] = 8;
    p[2] = (8 + zn_vd - 1) >> 8;
    p[3] = 8 + zn_vd - 1;
    if (gvd) {
        p[4] = (8 + zn_vd) >> 8;
        p[5] = 8 + zn_vd;
        p[6] = (8 + zn_vd + zn_gvd - 1) >> 8;
        p[7] = 8 + zn_vd + zn_gvd - 1;
        memcpy(p + 8 + zn_vd, zgvd, zn_gvd);
    } else
        memset(p + 4, 0xFF, 4);
    memcpy(p + 8, zvd, zn_vd);
    if (!nvd)
        ef[1].size = 0;

    ef[2].sfi = 0x0C;
    ef[2].size = 25;
    p = ef[2].data = calloc(25, 1);
    snprintf(path, sizeof path, "%s/EF_VD.xml", dir);
    stat(path, &st);
    p[0] = '0';
    strftime((char *)p + 1, 15, "%Y%m%d%H%M%S", gmtime(&st.st_mtime));

    free(pd);
    free(vd);
    free(gvd);
    free(zpd);
    free(zvd);
    free(zgvd);
    return 1;
}

static void load_card(void)
{
    const char *dir = getenv("CTAPI_CARD");

    if (!dir)
        return;
    if (load_kvk(dir))
        card = KVK;
    else if (load_egk(dir))
        card = EGK;
}

static void unload_card(void)
{
    int i;

    for (i = 0; i < 3; i++) {
        free(ef[i].data);
        ef[i].data = NULL;
        ef[i].size = 0;
    }
    card = NO_CARD;
    app = 0;
    current = NULL;
}

/* CLA 20: commands to the terminal. Returns the status word. */
static int terminal(const unsigned char *c)
{
    static const unsigned char atr_kvk[] = { 0xA2, 0x13, 0x10, 0x91 };
    static const unsigned char atr_egk[] = { 0x3B, 0x80, 0x80, 0x01, 0x01 };

    switch (c[1]) {
    case 0x13:                  /* GET STATUS, manufacturer data object */
        if (c[3] != 0x46)
            return 0x6A00;
        put(0x46);
        put(strlen(TERMINAL_ID));
        memcpy(out + n, TERMINAL_ID, strlen(TERMINAL_ID));
        n += strlen(TERMINAL_ID);
        return 0x9000;
    case 0x11:                  /* RESET CT */
        return 0x9000;
    case 0x12:                  /* REQUEST ICC */
        if (!card && !ejected)
            load_card();
        if (!card)
            return 0x6200;
        if (c[3] == 0x01) {     /* with the ATR */
            memcpy(out, card == KVK ? atr_kvk : atr_egk, card == KVK ? 4 : 5);
            n = card == KVK ? 4 : 5;
        }
        /* 90 00: memory card (KVK), 90 01: processor card (eGK) */
        return card == KVK ? 0x9000 : 0x9001;
    case 0x15:                  /* EJECT ICC */
        unload_card();
        ejected = 1;
        return 0x9000;
    }
    return 0x6D00;              /* instruction not supported */
}

/* CLA 00: commands to the card. Returns the status word. */
static int icc(const unsigned char *c, int lenc)
{
    static const unsigned char aid[] = { 0xD2, 0x76, 0x00, 0x00, 0x01 };
    long offset, le, i;

    switch (c[1]) {
    case 0xA4:                  /* SELECT by AID: D2 76 00 00 01 01 KVK, ...01 02 eGK health app */
        if (lenc < 11 || c[2] != 0x04 || c[4] != 6 || memcmp(c + 5, aid, 5) || c[10] != (card == KVK ? 1 : 2))
            return 0x6A82;
        app = 1;
        current = card == KVK ? &ef[0] : NULL;
        return 0x9000;
    case 0x0E:                  /* back to the MF */
        app = 0;
        current = NULL;
        return 0x9000;
    case 0xB0:                  /* READ BINARY */
        if (lenc == 5)
            le = c[4] ? c[4] : 256;
        else if (lenc == 7 && c[4] == 0)
            le = (c[5] << 8 | c[6]) ? (c[5] << 8 | c[6]) : 65536;
        else
            return 0x6700;
        if (c[2] & 0x80) {      /* short file id in P1, offset P2 */
            current = NULL;
            for (i = 0; card == EGK && app && i < 3; i++)
                if (ef[i].sfi == (c[2] & 0x1F))
                    current = &ef[i];
            if (!current)
                return 0x6A82;
            offset = c[3];
        } else {                /* offset P1 P2 in the current file */
            if (!current)
                return 0x6986;
            offset = c[2] << 8 | c[3];
        }
        if (offset > current->size)
            return 0x6B00;
        if (le > current->size - offset)
            le = current->size - offset;
        memcpy(out, current->data + offset, le);
        n = le;
        return 0x9000;
    }
    return 0x6D00;              /* instruction not supported */
}

signed char CT_init(CTN ctn, CTN pn)
{
#ifdef ORGA
    const char *ports = getenv("WMI_SERIALPORTS");
    const char *port = ports ? strstr(ports, "ORGA 900 USB (COM") : NULL;

    if (!port || atoi(port + strlen("ORGA 900 USB (COM")) != pn)
        return ERR_TRANS;
#endif
    if (opened)
        return ERR_INVALID;
    unload_card();
    ejected = 0;
    opened = 1;
    return OK;
}

signed char CT_data(CTN ctn, ADDR *dad, ADDR *sad, int lenc,
                    unsigned char *command, int *lenr, unsigned char *response)
{
    ADDR d;
    int sw;

    if (!opened || lenc < 4)
        return ERR_INVALID;
    n = 0;
    if (command[0] == 0x20)
        sw = terminal(command);
    else if (card)
        sw = icc(command, lenc);
    else
        return ERR_CT;
    put(sw >> 8);
    put(sw);
    if (n > *lenr)
        return ERR_MEMORY;
    memcpy(response, out, n);
    *lenr = n;
    d = *dad;                   /* the answer goes back from the addressee to the sender */
    *dad = *sad;
    *sad = d;
    return OK;
}

signed char CT_close(CTN ctn)
{
    unload_card();
    opened = 0;
    return OK;
}
