/*
 * winscard.c - a stand-in for Windows' winscard.dll that simulates card readers and a chip card
 * for this program under Mono (loaded as libwinscard.so). Written from the Declares that
 * ICCCard.vb calls (modICCWinCard.vb); only those functions are here.
 *
 * Readers: WINSCARD_READERS lists card files separated by ':'. Each file is one reader, named by
 * the file's base name without ".card". The card is in the reader while its file exists.
 * Card file: KEY=VALUE lines and '#' comments (see sample.card). AID=<hex>, KEY=<32 hex: 2-key
 * 3DES key for the TAC>, TRIES=<PIN tries left>, PROTOCOL=T0 for a card that negotiates T=0 (else
 * T=1), and EFxxxx=<hex> lines, each the next record (from 1) of EF xxxx; an empty value only
 * declares the EF. Card writes go back into the file.
 *
 * Signatures follow the Declares as 64-bit Mono marshals them: VB Integer = int32_t,
 * VB Long = int64_t, IntPtr = intptr_t, ByRef = pointer.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <pthread.h>
#include <openssl/evp.h>
#include <openssl/rand.h>

#define SCARD_S_SUCCESS              0
#define SCARD_E_INVALID_HANDLE       ((int32_t)0x80100003)
#define SCARD_E_NO_MEMORY            ((int32_t)0x80100006)
#define SCARD_E_INSUFFICIENT_BUFFER  ((int32_t)0x80100008)
#define SCARD_E_UNKNOWN_READER       ((int32_t)0x80100009)
#define SCARD_E_NO_SMARTCARD         ((int32_t)0x8010000C)
#define SCARD_E_PROTO_MISMATCH       ((int32_t)0x8010000F)
#define SCARD_E_NO_READERS_AVAILABLE ((int32_t)0x8010002E)
#define SCARD_W_REMOVED_CARD         ((int32_t)0x80100069)

#define SHARE_DIRECT 3
#define PROTOCOL_T0  1
#define PROTOCOL_T1  2
#define ATR_LEN      11   /* length reported by SCardStatus; the ATR itself is never asked for */
#define MAXR 16           /* readers remembered (by card file path) */
#define MAXC 64           /* open contexts */
#define MAXH 256          /* open card handles */
#define MAXL 1024         /* lines in a card file */
#define OUTMAX 4096       /* longest answer the card builds */

typedef struct { int32_t dwProtocol; int32_t cbPciLength; } SCARD_IO_REQUEST;

/* Per-reader card state: gen changes whenever the card is seen missing, so handles from before
   a pull stay dead; app/ef/verified are the card's selection and PIN state. */
static struct reader { char *path; int gen, app, verified; char ef[5]; } rd[MAXR];
static int nrd;
static struct handle { int32_t id, ctx; int r, gen, proto; } hs[MAXH];
static int32_t ctxs[MAXC];
static int32_t next_id = 0x1000;   /* handles are never reused within a process */
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;

typedef struct { char *ln[MAXL]; int n; } card;

/* ---- readers ---- */

static int env_paths(char *buf, size_t sz, char **p)
{
    const char *e = getenv("WINSCARD_READERS");
    char *save = NULL;
    int n = 0;
    snprintf(buf, sz, "%s", e ? e : "");
    for (char *s = strtok_r(buf, ":", &save); s && n < MAXR; s = strtok_r(NULL, ":", &save))
        p[n++] = s;
    return n;
}

static void name_of(const char *path, char *out, size_t sz)
{
    const char *b = strrchr(path, '/');
    b = b ? b + 1 : path;
    size_t n = strlen(b);
    if (n > 5 && strcmp(b + n - 5, ".card") == 0)
        n -= 5;
    snprintf(out, sz, "%.*s", (int)n, b);
}

static void reset(struct reader *r) { r->app = r->verified = 0; r->ef[0] = 0; }

static int reader_of(const char *path)
{
    for (int i = 0; i < nrd; i++)
        if (strcmp(rd[i].path, path) == 0)
            return i;
    if (nrd == MAXR)
        return -1;
    rd[nrd].path = strdup(path);
    reset(&rd[nrd]);
    return nrd++;
}

/* Is the card in reader i? A missing card ends the state and the handles of its insertion. */
static int present(int i)
{
    if (access(rd[i].path, F_OK) == 0)
        return 1;
    reset(&rd[i]);
    rd[i].gen++;
    return 0;
}

static int valid_ctx(int32_t c)
{
    for (int i = 0; c && i < MAXC; i++)
        if (ctxs[i] == c)
            return 1;
    return 0;
}

static struct handle *handle_of(int32_t id)
{
    for (int i = 0; id && i < MAXH; i++)
        if (hs[i].id == id)
            return &hs[i];
    return NULL;
}

static void drop(struct handle *h) { reset(&rd[h->r]); h->id = 0; }

/* ---- card file ---- */

static int card_load(const char *path, card *c)
{
    char buf[4096];
    FILE *f = fopen(path, "r");
    c->n = 0;
    if (!f)
        return -1;
    while (c->n < MAXL - 1 && fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        c->ln[c->n++] = strdup(buf);
    }
    fclose(f);
    return 0;
}

static void card_save(const char *path, card *c)
{
    FILE *f = fopen(path, "w");   /* same path and file, rewritten in place */
    if (!f)
        return;
    for (int i = 0; i < c->n; i++)
        fprintf(f, "%s\n", c->ln[i]);
    fclose(f);
}

static void card_free(card *c)
{
    for (int i = 0; i < c->n; i++)
        free(c->ln[i]);
}

static int is_key(const char *ln, const char *key)
{
    size_t k = strlen(key);
    return strncasecmp(ln, key, k) == 0 && ln[k] == '=';
}

static int line_of(card *c, const char *key)
{
    for (int i = 0; i < c->n; i++)
        if (is_key(c->ln[i], key))
            return i;
    return -1;
}

static const char *value(card *c, const char *key)
{
    int i = line_of(c, key);
    return i < 0 ? "" : c->ln[i] + strlen(key) + 1;
}

/* Records of EF ef: their line numbers into L, the EF's last line into *last.
   Returns the record count, or -1 when the card has no such EF. */
static int recs(card *c, const char *ef, int *L, int *last)
{
    char key[8];
    int k = 0;
    snprintf(key, sizeof key, "EF%s", ef);
    *last = -1;
    for (int i = 0; i < c->n; i++)
        if (is_key(c->ln[i], key)) {
            *last = i;
            if (c->ln[i][strlen(key) + 1])
                L[k++] = i;
        }
    return *last < 0 ? -1 : k;
}

/* Replaces line i, or inserts a new line before it, as KEY=VAL. */
static void put(card *c, int i, const char *key, const char *val, int insert)
{
    char *s = malloc(strlen(key) + strlen(val) + 2);
    sprintf(s, "%s=%s", key, val);
    if (insert) {   /* card_load leaves room for one more line */
        memmove(&c->ln[i + 1], &c->ln[i], (c->n - i) * sizeof c->ln[0]);
        c->n++;
    } else {
        free(c->ln[i]);
    }
    c->ln[i] = s;
}

static int hv(char ch)
{
    int l = ch | 0x20;
    return ch >= '0' && ch <= '9' ? ch - '0' : l >= 'a' && l <= 'f' ? l - 'a' + 10 : -1;
}

static int unhex(const char *s, uint8_t *out, int max)
{
    int n = 0;
    while (n < max && hv(s[2 * n]) >= 0 && hv(s[2 * n + 1]) >= 0) {
        out[n] = hv(s[2 * n]) << 4 | hv(s[2 * n + 1]);
        n++;
    }
    return n;
}

static int record(card *c, int line, uint8_t *out, int max)
{
    return unhex(strchr(c->ln[line], '=') + 1, out, max);
}

static const char *hex(const uint8_t *d, int n)
{
    static char s[1024];
    s[0] = 0;
    for (int i = 0; i < n && i < 511; i++)
        sprintf(s + 2 * i, "%02X", d[i]);
    return s;
}

static void set_tries(card *c, int t)
{
    char v[16];
    int i = line_of(c, "TRIES");
    snprintf(v, sizeof v, "%d", t);
    put(c, i < 0 ? c->n : i, "TRIES", v, i < 0);
}

/* TAC: 3DES (2-key) CBC MAC, zero IV, ISO 9797-1 padding method 2; the last cipher block. */
static void tac(const uint8_t key[16], const uint8_t *m, int n, uint8_t out[8])
{
    uint8_t buf[600], enc[600], iv[8] = {0};
    int len = 0, l = n;
    memcpy(buf, m, n);
    buf[l++] = 0x80;
    while (l % 8)
        buf[l++] = 0;
    EVP_CIPHER_CTX *x = EVP_CIPHER_CTX_new();
    EVP_EncryptInit_ex(x, EVP_des_ede_cbc(), NULL, key, iv);
    EVP_CIPHER_CTX_set_padding(x, 0);
    EVP_EncryptUpdate(x, enc, &len, buf, l);
    EVP_CIPHER_CTX_free(x);
    memcpy(out, enc + l - 8, 8);
}

/* ---- the card: runs one APDU, writes response + SW1 SW2 into out, returns its length ---- */

static int run(struct reader *r, card *c, const uint8_t *a, int n, uint8_t *out, int *dirty)
{
    static int L[MAXL];
    int len = 0, sw = 0x6D00, last, k;
    int lc = n > 5 ? a[4] : 0;
    const uint8_t *d = a + 5;
    uint32_t cmd = n >= 4 ? (uint32_t)a[0] << 24 | a[1] << 16 | a[2] << 8 | a[3] : 0;
    if (5 + lc > n)
        lc = n > 5 ? n - 5 : 0;

    if (cmd == 0x00A40400) {                          /* SELECT application */
        uint8_t aid[32];
        int al = unhex(value(c, "AID"), aid, sizeof aid);
        r->app = lc == al && memcmp(d, aid, al) == 0;
        r->ef[0] = 0;
        sw = r->app ? 0x9000 : 0x6A82;
    } else if (cmd == 0x00A40200) {                   /* SELECT EF */
        char ef[5];
        snprintf(ef, sizeof ef, "%02X%02X", lc == 2 ? d[0] : 0, lc == 2 ? d[1] : 0);
        sw = 0x6A82;
        if (r->app && lc == 2 && recs(c, ef, L, &last) >= 0) {
            strcpy(r->ef, ef);
            sw = 0x9000;
        }
    } else if ((cmd & 0xFFFF00FE) == 0x00B20004 || (cmd & 0xFFFF00FF) == 0x00D20004) {
        /* READ RECORD P1 (P2 04) or P1 to the last (P2 05); UPDATE RECORD P1 (D2) */
        int p1 = a[2];
        k = r->ef[0] ? recs(c, r->ef, L, &last) : -1;
        sw = k < 0 ? 0x6986 : p1 < 1 || p1 > k ? 0x6A83 : 0x9000;
        if (sw == 0x9000 && a[1] == 0xD2) {
            char key[8];
            snprintf(key, sizeof key, "EF%s", r->ef);
            put(c, L[p1 - 1], key, hex(d, lc), 0);
            *dirty = 1;
        }
        for (int i = p1; sw == 0x9000 && a[1] == 0xB2 && i <= (a[3] == 5 ? k : p1); i++) {
            int n = a[3] == 5 ? 2 : 0;      /* P2 05 gives each record as number, length, data */
            int m = record(c, L[i - 1], out + len + n, OUTMAX - 2 - len - n);
            if (n) {
                out[len] = i;
                out[len + 1] = m;
            }
            len += n + m;
        }
    } else if (cmd == 0x00200010) {                   /* VERIFY PIN */
        uint8_t pin[8];
        int t = atoi(value(c, "TRIES"));
        if (t <= 0)
            sw = 0x6620;
        else if (lc == 8 && recs(c, "00C2", L, &last) > 0
                 && record(c, L[0], pin, 8) == 8 && memcmp(pin, d, 8) == 0) {
            r->verified = 1;
            if (t != 3) {
                set_tries(c, 3);
                *dirty = 1;
            }
            sw = 0x9000;
        } else {
            r->verified = 0;
            set_tries(c, --t);
            *dirty = 1;
            sw = 0x63C0 | (t & 15);
        }
    } else if (cmd == 0x80200010) {                   /* PIN state */
        int t = atoi(value(c, "TRIES"));
        sw = r->verified ? 0x9000 : t <= 0 ? 0x6620 : 0x63C0 | (t & 15);
    } else if (cmd == 0x00860000) {                   /* GET CHALLENGE */
        RAND_bytes(out, 8);
        len = 8;
        sw = 0x9000;
    } else if (cmd == 0x00E21080) {                   /* APPEND to the log EF 1080 with TAC */
        uint8_t key[16], m[8 + 255], t8[8], rec[22 + 255];
        char seq[16];
        sw = 0x6A82;
        if ((k = recs(c, "1080", L, &last)) >= 0) {
            snprintf(seq, sizeof seq, "%08d", k + 1);
            memset(key, 0, sizeof key);
            unhex(value(c, "KEY"), key, 16);
            memcpy(m, seq, 8);
            memcpy(m + 8, d, lc);
            tac(key, m, 8 + lc, t8);
            rec[0] = (20 + lc) >> 8;                  /* length of the rest */
            rec[1] = (20 + lc) & 0xFF;
            rec[2] = 8;
            memcpy(rec + 3, seq, 8);
            rec[11] = lc;
            memcpy(rec + 12, d, lc);
            rec[12 + lc] = 0;
            rec[13 + lc] = 8;
            memcpy(rec + 14 + lc, t8, 8);
            /* the first record takes the place of an empty declaration line */
            put(c, k ? last + 1 : last, "EF1080", hex(rec, 22 + lc), k != 0);
            *dirty = 1;
            memcpy(out, rec + 2, 9);                  /* answer: 08, sequence, 00 08, TAC */
            memcpy(out + 9, rec + 12 + lc, 10);
            len = 19;
            sw = 0x9000;
        }
    } else if (cmd == 0x00820020) {                   /* terminal authentication */
        sw = 0x9000;
    }
    out[len++] = sw >> 8;
    out[len++] = sw & 0xFF;
    return len;
}

/* The protocol the card in this file negotiates. */
static int card_protocol(const char *path)
{
    card c;
    int t0 = card_load(path, &c) == 0 && strcasecmp(value(&c, "PROTOCOL"), "T0") == 0;
    card_free(&c);
    return t0 ? PROTOCOL_T0 : PROTOCOL_T1;
}

/* ---- exported functions ---- */

int32_t SCardEstablishContext(uint32_t dwScope, intptr_t pvReserved1, intptr_t pvReserved2,
                              intptr_t *phContext)
{
    int32_t rc = SCARD_E_NO_MEMORY;
    pthread_mutex_lock(&mu);
    for (int i = 0; i < MAXC; i++)
        if (!ctxs[i]) {
            *phContext = ctxs[i] = next_id++;
            rc = SCARD_S_SUCCESS;
            break;
        }
    pthread_mutex_unlock(&mu);
    return rc;
}

int64_t SCardReleaseContext(int32_t hContext)
{
    int32_t rc = SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&mu);
    for (int i = 0; hContext && i < MAXC; i++)
        if (ctxs[i] == hContext) {
            ctxs[i] = 0;
            rc = SCARD_S_SUCCESS;
        }
    for (int i = 0; rc == SCARD_S_SUCCESS && i < MAXH; i++)
        if (hs[i].id && hs[i].ctx == hContext)
            drop(&hs[i]);
    pthread_mutex_unlock(&mu);
    return rc;
}

int64_t SCardCancel(int32_t hContext)
{
    return SCARD_S_SUCCESS;
}

int32_t SCardListReadersA(intptr_t hContext, const char *mszGroups, char *mszReaders,
                          intptr_t *pcchReaders)
{
    char buf[8192], list[4096], *p[MAXR];
    int32_t rc = SCARD_S_SUCCESS;
    size_t need = 0;
    pthread_mutex_lock(&mu);
    int n = env_paths(buf, sizeof buf, p);
    for (int i = 0; i < n && need < sizeof list - 300; i++) {
        name_of(p[i], list + need, 256);
        need += strlen(list + need) + 1;
    }
    list[need++] = 0;
    if (!valid_ctx((int32_t)hContext))
        rc = SCARD_E_INVALID_HANDLE;
    else if (n == 0)
        rc = SCARD_E_NO_READERS_AVAILABLE;
    else if (mszReaders && *pcchReaders < (intptr_t)need)
        rc = SCARD_E_INSUFFICIENT_BUFFER;
    else if (mszReaders)
        memcpy(mszReaders, list, need);
    if (rc == SCARD_S_SUCCESS || rc == SCARD_E_INSUFFICIENT_BUFFER)
        *pcchReaders = need;
    pthread_mutex_unlock(&mu);
    return rc;
}

int32_t SCardConnectA(int32_t hContext, const char *szReader, intptr_t dwShareMode,
                      intptr_t dwPreferredProtocols, intptr_t *phCard, intptr_t *pdwActiveProtocol)
{
    char buf[8192], name[256], *p[MAXR];
    int32_t rc = SCARD_E_UNKNOWN_READER;
    pthread_mutex_lock(&mu);
    int n = env_paths(buf, sizeof buf, p), r = -1, i = 0;
    for (int k = 0; szReader && k < n && r < 0; k++) {
        name_of(p[k], name, sizeof name);
        if (strcmp(name, szReader) == 0)
            r = reader_of(p[k]);
    }
    while (i < MAXH && hs[i].id)
        i++;
    if (!valid_ctx(hContext))
        rc = SCARD_E_INVALID_HANDLE;
    else if (r >= 0 && !present(r) && dwShareMode != SHARE_DIRECT)
        rc = SCARD_E_NO_SMARTCARD;
    else if (r >= 0 && i == MAXH)
        rc = SCARD_E_NO_MEMORY;
    else if (r >= 0) {
        struct handle *h = &hs[i];
        h->id = next_id++;
        h->ctx = hContext;
        h->r = r;
        h->gen = rd[r].gen;
        h->proto = dwShareMode == SHARE_DIRECT ? 0 : card_protocol(rd[r].path);
        reset(&rd[r]);                                /* a new connect starts afresh */
        *phCard = h->id;
        *pdwActiveProtocol = h->proto;
        rc = SCARD_S_SUCCESS;
    }
    pthread_mutex_unlock(&mu);
    return rc;
}

int64_t SCardDisconnect(int32_t hCard, intptr_t dwDisposition)
{
    int32_t rc = SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&mu);
    struct handle *h = handle_of(hCard);
    if (h) {
        drop(h);
        rc = SCARD_S_SUCCESS;
    }
    pthread_mutex_unlock(&mu);
    return rc;
}

int32_t SCardStatusA(int32_t hCard, const char *szReaderName, intptr_t *pcchReaderLen,
                     intptr_t *pdwState, intptr_t *pdwProtocol, void *pbAtr, intptr_t *pcbAtrLen)
{
    char name[256];
    int32_t rc = SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&mu);
    struct handle *h = handle_of(hCard);
    if (h) {
        int in = present(h->r);
        name_of(rd[h->r].path, name, sizeof name);
        *pcchReaderLen = strlen(name) + 1;            /* szReaderName itself is not written */
        *pdwState = in ? 6 : 1;                       /* SCARD_SPECIFIC : SCARD_ABSENT */
        *pdwProtocol = h->proto;
        *pcbAtrLen = in ? ATR_LEN : 0;                /* pbAtr is not written */
        rc = SCARD_S_SUCCESS;
    }
    pthread_mutex_unlock(&mu);
    return rc;
}

int32_t SCardTransmit(intptr_t hCard, SCARD_IO_REQUEST *pioSendPci, const uint8_t *pbSendBuffer,
                      int32_t cbSendLength, SCARD_IO_REQUEST *pioRecvPci, uint8_t *pbRecvBuffer,
                      intptr_t *pcbRecvLength)
{
    uint8_t out[OUTMAX];
    card c;
    int len, dirty = 0;
    int32_t rc = SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&mu);
    struct handle *h = handle_of((int32_t)hCard);
    if (h) {
        struct reader *r = &rd[h->r];
        /* a send header naming another protocol than the connection's is refused */
        rc = pioSendPci->dwProtocol != h->proto ? SCARD_E_PROTO_MISMATCH : SCARD_W_REMOVED_CARD;
        if (rc == SCARD_W_REMOVED_CARD && present(h->r) && h->gen == r->gen && card_load(r->path, &c) == 0) {
            len = run(r, &c, pbSendBuffer, cbSendLength, out, &dirty);
            if (dirty)
                card_save(r->path, &c);
            card_free(&c);
            rc = SCARD_E_INSUFFICIENT_BUFFER;
            if (len <= *pcbRecvLength) {
                memcpy(pbRecvBuffer, out, len);
                *pcbRecvLength = len;
                rc = SCARD_S_SUCCESS;
            }
        }
    }
    if (rc != SCARD_S_SUCCESS)
        *pcbRecvLength = 0;
    pthread_mutex_unlock(&mu);
    return rc;
}
