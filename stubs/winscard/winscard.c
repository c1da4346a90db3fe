/* Stand-in for winscard.dll (PC/SC) and for kernel32's FormatMessageA, so that the library runs
 * under Mono on Linux. It is a device stand-in, not a PC/SC implementation: each file NAME.card in
 * the folder $SCARD_READERS is a reader called NAME, an empty file a reader with no card, and a
 * card file's contents the card, which answers the tachograph card commands the library sends.
 * There is no real cryptography: signatures come from a plain digest, DSRC messages are XORed.
 * Only the calls the library makes are here, with the layout its Declares give under Mono on
 * 64-bit Linux (handles and counts are 32-bit ints). make builds it into libwinscard.so and
 * libkernel32.so. */
#include <dirent.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SCARD_S_SUCCESS 0
#define SCARD_E_INVALID_HANDLE ((int32_t)0x80100003)
#define SCARD_E_INSUFFICIENT_BUFFER ((int32_t)0x80100008)
#define SCARD_E_UNKNOWN_READER ((int32_t)0x80100009)
#define SCARD_E_NO_SMARTCARD ((int32_t)0x8010000C)
#define SCARD_E_NO_READERS_AVAILABLE ((int32_t)0x8010002E)
#define SCARD_LEAVE_CARD 0
#define SCARD_STATE_CHANGED 0x2
#define SCARD_STATE_EMPTY 0x10
#define SCARD_STATE_PRESENT 0x20

typedef struct { int32_t dwProtocol, dbPciLength; } SCARD_IO_REQUEST;
typedef struct {
    char *szReader;
    int32_t pvUserData, dwCurrentState, dwEventState, cbAtr;
    uint8_t rgbAtr[35];
} SCARD_READERSTATEA;

typedef struct { int df; unsigned fid; uint8_t *data; int len, line; } ef_t;
typedef struct {
    char *path, *text, **lines;
    int nlines, atrlen, keylen, ndf, nefs;
    uint8_t atr[35], key[64], aid[16][16];
    int aidlen[16];
    ef_t efs[64];
} card_t;
typedef struct handle {
    int32_t id, ctx; /* ctx 0: a context; else a card handle made on context ctx */
    card_t *card;
    int df, ef, hashed, challenge, npending;
    uint64_t digest;
    uint8_t pending[256];
    struct handle *next;
} handle_t;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static handle_t *handles;
static int32_t next_id = 0x1000;
static const uint8_t G2_AID[] = {0xFF, 'S', 'M', 'R', 'D', 'T'};

static handle_t *find(int32_t id, int card) {
    for (handle_t *h = handles; h; h = h->next)
        if (id && h->id == id && (h->ctx != 0) == card) return h;
    return NULL;
}

static void free_card(card_t *c) {
    if (!c) return;
    for (int i = 0; i < c->nefs; i++) free(c->efs[i].data);
    free(c->path); free(c->text); free(c->lines); free(c);
}

static void drop(handle_t *d) {
    for (handle_t **p = &handles; *p; p = &(*p)->next)
        if (*p == d) { *p = d->next; free_card(d->card); free(d); return; }
}

/* Hex digits, spaces between them allowed; returns the byte count, or -1. */
static int hexbytes(const char *s, uint8_t *out, int max) {
    int n = 0, half = -1;
    for (; *s; s++) {
        int v;
        if (*s == ' ' || *s == '\t' || *s == '\r') continue;
        if (*s >= '0' && *s <= '9') v = *s - '0';
        else if ((*s | 32) >= 'a' && (*s | 32) <= 'f') v = (*s | 32) - 'a' + 10;
        else return -1;
        if (half < 0) half = v;
        else { if (n == max) return -1; out[n++] = (uint8_t)(half << 4 | v); half = -1; }
    }
    return half < 0 ? n : -1;
}

static char *reader_path(const char *reader) {
    const char *dir = getenv("SCARD_READERS");
    char *p = malloc(strlen(dir ? dir : ".") + strlen(reader) + 7);
    sprintf(p, "%s/%s.card", dir ? dir : ".", reader);
    return p;
}

/* Loads a reader's file: *exists tells if there is such a reader; NULL with it set: no card. */
static card_t *load_card(const char *reader, int *exists) {
    char *path = reader_path(reader);
    FILE *f = strchr(reader, '/') ? NULL : fopen(path, "rb");
    *exists = f != NULL;
    if (!f) { free(path); return NULL; }
    card_t *c = calloc(1, sizeof *c);
    c->path = path;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    rewind(f);
    c->text = malloc(size + 1);
    size = (long)fread(c->text, 1, size, f);
    c->text[size] = 0;
    fclose(f);
    c->lines = malloc(sizeof(char *) * (size + 2));
    for (char *s = c->text;; s++) {
        c->lines[c->nlines++] = s;
        if (!(s = strchr(s, '\n'))) break;
        *s = 0;
    }
    int df = -1;
    for (int i = 0; i < c->nlines; i++) {
        char buf[32768], word[8] = "", *end;
        int at = 0, n = -2;
        snprintf(buf, sizeof buf, "%s", c->lines[i]);
        if (strchr(buf, '#')) *strchr(buf, '#') = 0;
        if (sscanf(buf, "%7s %n", word, &at) < 1) continue;
        if (!strcmp(word, "atr")) n = c->atrlen = hexbytes(buf + at, c->atr, sizeof c->atr);
        else if (!strcmp(word, "key")) n = c->keylen = hexbytes(buf + at, c->key, sizeof c->key);
        else if (!strcmp(word, "df") && c->ndf < 16) {
            df = c->ndf++;
            n = c->aidlen[df] = hexbytes(buf + at, c->aid[df], 16);
        } else if (!strcmp(word, "ef") && c->nefs < 64) {
            ef_t *e = &c->efs[c->nefs++];
            e->df = df; e->line = i;
            e->fid = (unsigned)strtoul(buf + at, &end, 16);
            e->data = malloc(strlen(buf) / 2 + 1);
            n = e->len = end == buf + at ? -1 : hexbytes(end, e->data, (int)strlen(buf) / 2 + 1);
        }
        if (n < 0) fprintf(stderr, "winscard stand-in: %s line %d not understood\n", path, i + 1);
    }
    if (c->atrlen <= 0 && c->nefs == 0) { free_card(c); return NULL; }
    return c;
}

/* UPDATE BINARY lasts: the EF's line is written anew and the file saved. */
static void save_ef(card_t *c, ef_t *e) {
    char *line = malloc(e->len * 2 + 16);
    int k = sprintf(line, "ef %04X ", e->fid);
    for (int i = 0; i < e->len; i++) k += sprintf(line + k, "%02X", e->data[i]);
    c->lines[e->line] = line; /* kept for later saves; freed with the process */
    FILE *f = fopen(c->path, "wb");
    for (int i = 0; f && i < c->nlines; i++) fprintf(f, i ? "\n%s" : "%s", c->lines[i]);
    if (f) fclose(f);
}

static uint64_t digest(const ef_t *e) {
    uint64_t d = 1469598103934665603ULL ^ e->fid;
    for (int i = 0; i < e->len; i++) d = (d ^ e->data[i]) * 1099511628211ULL;
    return d;
}

#define SW(a, b) (r[k++] = (a), r[k++] = (b), k)

/* Runs one command APDU; writes the response (data and SW1 SW2) to r, returns its length. */
static int apdu(handle_t *h, const uint8_t *c, int n, uint8_t *r) {
    card_t *cd = h->card;
    int k = 0, challenged = h->challenge, lc = n > 5 ? c[4] : 0;
    ef_t *ef = h->ef >= 0 ? &cd->efs[h->ef] : NULL;
    h->challenge = 0;
    if (n >= 5 && c[0] == 0x00 && c[1] == 0xC0) { /* get response: 5 bytes (P1 P2 not checked) */
        if (n != 5) return SW(0x67, 0x00);
        if (!h->npending) return SW(0x69, 0x85);
        memcpy(r, h->pending, h->npending);
        k = h->npending;
        h->npending = 0;
        return SW(0x90, 0x00);
    }
    if (n < 4 || (n > 5 && n < 5 + lc)) return SW(0x67, 0x00);
    const uint8_t *d = c + 5;
    unsigned cmd = (unsigned)c[0] << 24 | c[1] << 16 | c[2] << 8 | c[3];
    int off = c[2] << 8 | c[3], le = n > 4 && c[4] ? c[4] : 256;

    if (cmd == 0x00A4040C) { /* select application by AID */
        h->hashed = 0;
        for (int i = 0; i < cd->ndf; i++)
            if (cd->aidlen[i] == lc && !memcmp(cd->aid[i], d, lc)) { h->df = i; h->ef = -1; return SW(0x90, 0x00); }
        return SW(0x6A, 0x82);
    }
    if (cmd == 0x00A4020C) { /* select EF by FID in the current DF */
        for (int i = 0; i < cd->nefs; i++)
            if (lc == 2 && cd->efs[i].df == h->df && cd->efs[i].fid == (unsigned)(d[0] << 8 | d[1])) { h->ef = i; return SW(0x90, 0x00); }
        return SW(0x6A, 0x82);
    }
    if (c[0] == 0x00 && c[1] == 0xB0) { /* read binary */
        if (!ef) return SW(0x69, 0x86);
        if (off > ef->len) return SW(0x6B, 0x00);
        int cnt = ef->len - off < le ? ef->len - off : le;
        memcpy(r, ef->data + off, cnt);
        k = cnt;
        return cnt < le ? SW(0x62, 0x82) : SW(0x90, 0x00);
    }
    if (c[0] == 0x00 && c[1] == 0xD6) { /* update binary */
        if (!ef) return SW(0x69, 0x86);
        if (off + lc > ef->len) return SW(0x67, 0x00);
        memcpy(ef->data + off, d, lc);
        save_ef(cd, ef);
        return SW(0x90, 0x00);
    }
    if (cmd == 0x802A9000) { /* perform hash of file */
        if (!ef) return SW(0x69, 0x86);
        h->digest = digest(ef);
        h->hashed = 1;
        return SW(0x90, 0x00);
    }
    if (cmd == 0x002A9E9A) { /* compute digital signature over the kept digest */
        if (!h->hashed) return SW(0x69, 0x85);
        uint64_t x = h->digest | 1;
        for (k = 0; k < 128; k++) {
            x ^= x >> 12; x ^= x << 25; x ^= x >> 27;
            r[k] = (uint8_t)((x * 2685821657736338717ULL) >> 56);
        }
        return SW(0x90, 0x00);
    }
    if (cmd == 0x00840000) { /* get challenge */
        for (k = 0; k < 8; k++) r[k] = (uint8_t)rand();
        h->challenge = 1;
        return SW(0x90, 0x00);
    }
    if (cmd == 0x00820000) /* external authenticate */
        return challenged ? SW(0x90, 0x00) : SW(0x69, 0x85);
    if (cmd == 0x802A80B0) { /* process DSRC message: decipher the '87' object's payload */
        if (!cd->keylen || h->df < 0 || cd->aidlen[h->df] != 6 || memcmp(cd->aid[h->df], G2_AID, 6)) return SW(0x69, 0x85);
        for (int i = 0; i + 1 < lc;) {
            int tag = d[i++], len = d[i++];
            if (len == 0x81 && i < lc) len = d[i++];
            else if (len == 0x82 && i + 1 < lc) len = d[i] << 8 | d[i + 1], i += 2;
            else if (len > 0x7F) break;
            if (i + len > lc) break;
            if (tag == 0x87 && len >= 1) {
                h->npending = len - 1;
                for (int j = 0; j < len - 1; j++) h->pending[j] = d[i + 1 + j] ^ cd->key[j % cd->keylen];
                if (n == 5 + lc) return SW(0x61, h->npending);
                memcpy(r, h->pending, h->npending);
                k = h->npending;
                h->npending = 0;
                return SW(0x90, 0x00);
            }
            i += len;
        }
        return SW(0x6A, 0x80);
    }
    return SW(0x6D, 0x00);
}

#define LOCKED(...) do { int32_t rv_; pthread_mutex_lock(&lock); __VA_ARGS__; pthread_mutex_unlock(&lock); return rv_; } while (0)
#define RETURN(v) do { rv_ = (v); goto out_; } while (0)

int32_t SCardEstablishContext(int32_t scope, int32_t r1, int32_t r2, int32_t *ctx) {
    (void)scope; (void)r1; (void)r2;
    LOCKED({
        handle_t *h = calloc(1, sizeof *h);
        h->id = next_id++;
        h->next = handles;
        handles = h;
        *ctx = h->id;
        rv_ = SCARD_S_SUCCESS;
    });
}

int32_t SCardReleaseContext(int32_t ctx) {
    LOCKED({
        handle_t *c = find(ctx, 0);
        rv_ = c ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE;
        for (handle_t *h = handles, *next; c && h; h = next) {
            next = h->next;
            if (h->ctx == ctx) drop(h);
        }
        if (c) drop(c);
    });
}

int32_t SCardCancel(int32_t ctx) { LOCKED(rv_ = find(ctx, 0) ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE); }

static int by_name(const void *a, const void *b) { return strcmp(*(char *const *)a, *(char *const *)b); }

int32_t SCardListReadersA(int32_t ctx, const char *groups, char *readers, int32_t *len) {
    (void)groups;
    LOCKED({
        char *names[1024];
        int n = 0, need = 1;
        const char *dir = getenv("SCARD_READERS");
        struct dirent *e;
        if (ctx && !find(ctx, 0)) RETURN(SCARD_E_INVALID_HANDLE); /* 0 is no context, as PC/SC allows */
        DIR *dp = opendir(dir ? dir : ".");
        while (dp && n < 1024 && (e = readdir(dp))) {
            size_t l = strlen(e->d_name);
            if (l > 5 && !strcmp(e->d_name + l - 5, ".card")) {
                names[n] = strndup(e->d_name, l - 5);
                need += (int)l - 4;
                n++;
            }
        }
        if (dp) closedir(dp);
        qsort(names, n, sizeof *names, by_name);
        rv_ = !n ? SCARD_E_NO_READERS_AVAILABLE : readers && *len < need ? SCARD_E_INSUFFICIENT_BUFFER : SCARD_S_SUCCESS;
        for (int i = 0, at = 0; i < n; i++) {
            if (readers && rv_ == SCARD_S_SUCCESS) { strcpy(readers + at, names[i]); at += strlen(names[i]) + 1; readers[at] = 0; }
            free(names[i]);
        }
        if (n) *len = need;
    out_:;
    });
}

int32_t SCardConnectA(int32_t ctx, const char *reader, int32_t share, int32_t protocols, int32_t *card, int32_t *protocol) {
    (void)share; (void)protocols;
    LOCKED({
        int exists;
        card_t *cd;
        if (!find(ctx, 0)) RETURN(SCARD_E_INVALID_HANDLE);
        if (!(cd = load_card(reader, &exists))) RETURN(exists ? SCARD_E_NO_SMARTCARD : SCARD_E_UNKNOWN_READER);
        handle_t *h = calloc(1, sizeof *h);
        h->id = next_id++;
        h->ctx = ctx;
        h->card = cd;
        h->df = h->ef = -1;
        h->next = handles;
        handles = h;
        *card = h->id;
        *protocol = 2; /* T=1 */
        rv_ = SCARD_S_SUCCESS;
    out_:;
    });
}

int32_t SCardReconnect(int32_t card, int32_t share, int32_t protocols, int32_t init, int32_t *protocol) {
    (void)share; (void)protocols;
    LOCKED({
        handle_t *h = find(card, 1);
        if (!h) RETURN(SCARD_E_INVALID_HANDLE);
        if (init != SCARD_LEAVE_CARD) { h->df = h->ef = -1; h->hashed = h->challenge = h->npending = 0; }
        *protocol = 2;
        rv_ = SCARD_S_SUCCESS;
    out_:;
    });
}

int32_t SCardDisconnect(int32_t card, int32_t disposition) {
    (void)disposition;
    LOCKED({
        handle_t *h = find(card, 1);
        rv_ = h ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE;
        if (h) drop(h);
    });
}

int32_t SCardBeginTransaction(int32_t card) { LOCKED(rv_ = find(card, 1) ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE); }

int32_t SCardEndTransaction(int32_t card, int32_t disposition) {
    (void)disposition;
    LOCKED(rv_ = find(card, 1) ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE);
}

int32_t SCardGetStatusChangeA(int32_t ctx, int32_t timeout, SCARD_READERSTATEA *states, int32_t count) {
    (void)timeout;
    LOCKED({
        if (!find(ctx, 0)) RETURN(SCARD_E_INVALID_HANDLE);
        for (int i = 0; i < count; i++) {
            int exists;
            card_t *cd = load_card(states[i].szReader, &exists);
            if (!exists) RETURN(SCARD_E_UNKNOWN_READER);
            states[i].dwEventState = SCARD_STATE_CHANGED | (cd ? SCARD_STATE_PRESENT : SCARD_STATE_EMPTY);
            states[i].cbAtr = cd && cd->atrlen > 0 ? cd->atrlen : 0;
            if (cd) memcpy(states[i].rgbAtr, cd->atr, states[i].cbAtr);
            free_card(cd);
        }
        rv_ = SCARD_S_SUCCESS;
    out_:;
    });
}

int32_t SCardTransmit(int32_t card, SCARD_IO_REQUEST *send_pci, const uint8_t *send, int32_t send_len,
                      SCARD_IO_REQUEST *recv_pci, uint8_t *recv, int32_t *recv_len) {
    (void)send_pci; (void)recv_pci;
    LOCKED({
        uint8_t r[1024];
        handle_t *h = find(card, 1);
        if (!h) RETURN(SCARD_E_INVALID_HANDLE);
        int k = apdu(h, send, send_len, r);
        if (k > *recv_len) RETURN(SCARD_E_INSUFFICIENT_BUFFER);
        memcpy(recv, r, k);
        *recv_len = k;
        rv_ = SCARD_S_SUCCESS;
    out_:;
    });
}

int32_t FormatMessageA(int32_t flags, int32_t source, int32_t code, int32_t language, char *buffer, int32_t size, int32_t args) {
    (void)flags; (void)source; (void)language; (void)args;
    const char *m = code == SCARD_E_INVALID_HANDLE ? "The supplied handle was not valid."
        : code == SCARD_E_INSUFFICIENT_BUFFER ? "The data buffer for returned data is too small."
        : code == SCARD_E_UNKNOWN_READER ? "The reader name is not known."
        : code == SCARD_E_NO_SMARTCARD ? "There is no card in the reader."
        : code == SCARD_E_NO_READERS_AVAILABLE ? "No card reader is available." : NULL;
    if (!m || size <= 0) return 0;
    snprintf(buffer, size, "%s\r\n", m);
    return (int32_t)strlen(buffer);
}
