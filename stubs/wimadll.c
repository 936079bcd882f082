/*
 * STAND-IN for wimadll.dll, the Windows disk image library that cannot be had here.
 * Written from its callers (the Declare lines in 003_WinPOC/src/Wimadll.vb, the C# declarations
 * in 002_WinImage/src/Wimadll.cs and the code that calls them) and ../shared/wimadll.md; only the
 * called members. It does the real work on real image files: FAT12/16/32 volumes, held in memory
 * or read on demand from a file at an offset, and ISO 9660 images. Built with gcc into
 * libwimadll.so, which Mono loads for "wimadll.dll".
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#include <time.h>
#include <unistd.h>
#include <zlib.h>

typedef int BOOL;

#pragma pack(push, 1)
typedef struct {
    char nom[8], ext[3], szCompactName[13];
    uint8_t bAttr, dir_CreateMSec;
    int16_t dir_CreateDate, DosTime, DosDate;
    int32_t fIsSubDir, fSel, fLfnEntry;
    uint32_t dwSize, uiPosInDir, dwLocalisation, dwTrueSize;
    char longname[256];
    int16_t dir_CreateTime, dir_LastAccessDate;
} DIRINFO;

typedef struct {
    uint8_t part[16];
    uint32_t dwPos, dwPosPartition;
    int32_t fIsFat32, fIsFat, fIsNtfs, fIsLinux;
    uint8_t bDisk, bFill[3];
} PARTDESC;

typedef struct {
    uint32_t dwSizeStruct, dwCurrentPos, dwReserved1, dwTotalSize, dwReserved2;
    char *lpszName, *lpszFullName;
} PROGRESSFILE_SUPINFO;
#pragma pack(pop)

typedef int (*WimCB)(uint32_t, uint32_t, uint32_t, void *, void *);
typedef BOOL (*WimWrCB)(uint8_t *, uint32_t, void *);

#define EV_PROGRESSPERCENT 0x7FFF000A
#define BUFSIZE 32768
#define MAXDEPTH 64

/* One level of the current folder: first cluster (0: the fixed FAT12/16 root) or ISO extent. */
typedef struct {
    uint32_t start, size;
    char name[256];
} LEVEL;

typedef struct {
    int mounted, iso;
    uint8_t *mem;           /* the whole image, for images held in memory */
    size_t memsize;
    FILE *f;                /* else the file the volume is read from, at byte base */
    uint64_t base;
    uint32_t bps, spc, nfats, fatsz, rootsec, rootents, firstdata, nclus, fattype;
    uint8_t *fat;           /* the first FAT: inside mem, or a copy read from f */
    char label[33];         /* ISO */
    LEVEL dir[MAXDEPTH];
    int depth;
    DIRINFO *snap;
    uint32_t nsnap;
} IMA;

static uint32_t le16(const uint8_t *p) { return p[0] | p[1] << 8; }
static uint32_t le32(const uint8_t *p) { return le16(p) | le16(p + 2) << 16; }
static void put16(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; }
static void put32(uint8_t *p, uint32_t v) { put16(p, v); put16(p + 2, v >> 16); }

static IMA *ok(void *p)
{
    IMA *h = p;
    return h && h->mounted ? h : NULL;
}

static int rd(IMA *h, uint64_t off, void *buf, size_t n)
{
    if (h->mem) {
        if (off + n > h->memsize)
            return 0;
        memcpy(buf, h->mem + off, n);
        return 1;
    }
    return h->f && fseeko(h->f, (off_t)(h->base + off), SEEK_SET) == 0 && fread(buf, 1, n, h->f) == n;
}

/* ---------- FAT ---------- */

static int mountfat(IMA *h)
{
    uint8_t b[512];
    uint32_t tot;
    if (!rd(h, 0, b, 512) || b[510] != 0x55 || b[511] != 0xAA)
        return 0;
    h->bps = le16(b + 11);
    h->spc = b[13];
    h->nfats = b[16];
    h->rootents = le16(b + 17);
    tot = le16(b + 19) ? le16(b + 19) : le32(b + 32);
    h->fatsz = le16(b + 22) ? le16(b + 22) : le32(b + 36);
    if (h->bps < 512 || h->bps > 4096 || (h->bps & (h->bps - 1)) || !h->spc || (h->spc & (h->spc - 1))
        || !le16(b + 14) || !h->nfats || !h->fatsz)
        return 0;
    h->rootsec = le16(b + 14) + h->nfats * h->fatsz;
    h->firstdata = h->rootsec + (h->rootents * 32 + h->bps - 1) / h->bps;
    if (tot <= h->firstdata)
        return 0;
    h->nclus = (tot - h->firstdata) / h->spc;
    h->fattype = h->nclus < 4085 ? 12 : h->nclus < 65525 ? 16 : 32;
    if (h->mem) {
        if ((uint64_t)h->firstdata * h->bps > h->memsize)
            return 0;
        h->fat = h->mem + le16(b + 14) * h->bps;
    } else {
        h->fat = malloc((size_t)h->fatsz * h->bps);
        if (!rd(h, (uint64_t)le16(b + 14) * h->bps, h->fat, (size_t)h->fatsz * h->bps))
            return 0;
    }
    h->depth = 0;
    memset(&h->dir[0], 0, sizeof h->dir[0]);
    h->dir[0].start = h->fattype == 32 ? le32(b + 44) : 0;
    return h->mounted = 1;
}

static uint32_t fatget(IMA *h, uint32_t c)
{
    if (h->fattype == 12)
        return c & 1 ? le16(h->fat + c + c / 2) >> 4 : le16(h->fat + c + c / 2) & 0xFFF;
    if (h->fattype == 16)
        return le16(h->fat + c * 2);
    return le32(h->fat + c * 4) & 0x0FFFFFFF;
}

/* Sets cluster c to v in every FAT of an image in memory. */
static void fatset(IMA *h, uint32_t c, uint32_t v)
{
    for (uint32_t i = 0; i < h->nfats; i++) {
        uint8_t *p = h->mem + ((size_t)le16(h->mem + 14) + i * h->fatsz) * h->bps;
        if (h->fattype == 12) {
            uint32_t w = le16(p + c + c / 2);
            put16(p + c + c / 2, c & 1 ? (w & 0xF) | v << 4 : (w & 0xF000) | (v & 0xFFF));
        } else if (h->fattype == 16)
            put16(p + c * 2, v);
        else
            put32(p + c * 4, (le32(p + c * 4) & 0xF0000000) | (v & 0x0FFFFFFF));
    }
}

static int lastclus(IMA *h, uint32_t c) { return c < 2 || c >= h->nclus + 2; }

static uint64_t clusoff(IMA *h, uint32_t c)
{
    return ((uint64_t)h->firstdata + (uint64_t)(c - 2) * h->spc) * h->bps;
}

/* Byte offset of the 32-byte slot i of a FAT folder, or 0 past its end. */
static uint64_t slotoff(IMA *h, LEVEL *l, uint32_t i)
{
    uint32_t per = h->bps * h->spc / 32, c = l->start, k;
    if (!l->start)
        return i < h->rootents ? (uint64_t)h->rootsec * h->bps + i * 32 : 0;
    for (k = i / per; k && !lastclus(h, c); k--)
        c = fatget(h, c);
    return lastclus(h, c) ? 0 : clusoff(h, c) + (i % per) * 32;
}

/* The raw bytes of a folder: the fixed root, a cluster chain or an ISO extent. */
static uint8_t *rawdir(IMA *h, LEVEL *l, uint32_t *len)
{
    uint32_t cs = h->bps * h->spc, c, i;
    uint8_t *b = NULL;
    *len = 0;
    if (h->iso || !l->start) {
        *len = h->iso ? l->size : h->rootents * 32;
        b = calloc(*len + 1, 1);
        if (!rd(h, h->iso ? (uint64_t)l->start * 2048 : (uint64_t)h->rootsec * h->bps, b, *len))
            *len = 0;
        return b;
    }
    for (c = l->start, i = 0; !lastclus(h, c) && i < h->nclus; c = fatget(h, c), i++) {
        b = realloc(b, *len + cs);
        if (!rd(h, clusoff(h, c), b + *len, cs))
            break;
        *len += cs;
    }
    return b;
}

static void compact(char *out, const char *nom, const char *ext)
{
    int n = 8, e = 3;
    while (n && nom[n - 1] == ' ')
        n--;
    while (e && ext[e - 1] == ' ')
        e--;
    sprintf(out, e ? "%.*s.%.*s" : "%.*s", n, nom, e, ext);
}

static uint8_t lfnsum(const uint8_t *s)
{
    uint8_t x = 0;
    for (int i = 0; i < 11; i++)
        x = ((x & 1) << 7) + (x >> 1) + s[i];
    return x;
}

static const int lfnat[13] = {1, 3, 5, 7, 9, 14, 16, 18, 20, 22, 24, 28, 30};

static void toutf8(char *o, size_t max, const uint16_t *s)
{
    size_t j = 0;
    for (; *s && *s != 0xFFFF; s++) {
        unsigned c = *s, k = c < 0x80 ? 1 : c < 0x800 ? 2 : 3;
        if (j + k >= max)
            break;
        if (k == 1)
            o[j] = c;
        else if (k == 2)
            o[j] = 0xC0 | c >> 6, o[j + 1] = 0x80 | (c & 0x3F);
        else
            o[j] = 0xE0 | c >> 12, o[j + 1] = 0x80 | ((c >> 6) & 0x3F), o[j + 2] = 0x80 | (c & 0x3F);
        j += k;
    }
    o[j] = 0;
}

static int toutf16(uint16_t *o, int max, const char *s)
{
    const uint8_t *p = (const uint8_t *)s;
    int n = 0;
    while (*p && n < max) {
        if (*p < 0x80)
            o[n++] = *p++;
        else if ((*p & 0xE0) == 0xC0 && p[1])
            o[n++] = (p[0] & 0x1F) << 6 | (p[1] & 0x3F), p += 2;
        else if (p[1] && p[2])
            o[n++] = (p[0] & 0x0F) << 12 | (p[1] & 0x3F) << 6 | (p[2] & 0x3F), p += 3;
        else
            break;
    }
    return n;
}

static void addent(DIRINFO **v, uint32_t *n, DIRINFO *d)
{
    *v = realloc(*v, (*n + 1) * sizeof **v);
    d->uiPosInDir = *n;
    (*v)[(*n)++] = *d;
}

static void fatlist(IMA *h, uint8_t *b, uint32_t len, DIRINFO **v, uint32_t *n)
{
    uint16_t lfn[21 * 13];
    int have = 0, sum = 0;
    DIRINFO d;
    for (uint32_t i = 0; i + 32 <= len && b[i]; i += 32) {
        uint8_t *e = b + i;
        if (e[0] == 0xE5) {
            have = 0;
            continue;
        }
        if ((e[11] & 0x3F) == 0x0F) {
            int seq = e[0] & 0x1F;
            if (e[0] & 0x40)
                memset(lfn, 0, sizeof lfn), have = 1, sum = e[13];
            if (!have || !seq || seq > 20 || e[13] != sum)
                have = 0;
            else
                for (int k = 0; k < 13; k++)
                    lfn[(seq - 1) * 13 + k] = le16(e + lfnat[k]);
            continue;
        }
        if (e[11] & 0x08) {
            have = 0;
            continue;
        }
        memset(&d, 0, sizeof d);
        memcpy(d.nom, e, 8);
        memcpy(d.ext, e + 8, 3);
        if ((uint8_t)d.nom[0] == 0x05)
            d.nom[0] = (char)0xE5;
        compact(d.szCompactName, d.nom, d.ext);
        d.fLfnEntry = have && lfnsum(e) == sum;
        if (d.fLfnEntry)
            toutf8(d.longname, sizeof d.longname, lfn);
        else
            strcpy(d.longname, d.szCompactName);
        have = 0;
        d.bAttr = e[11];
        d.dir_CreateMSec = e[13];
        d.dir_CreateTime = le16(e + 14);
        d.dir_CreateDate = le16(e + 16);
        d.dir_LastAccessDate = le16(e + 18);
        d.DosTime = le16(e + 22);
        d.DosDate = le16(e + 24);
        d.fIsSubDir = (e[11] & 0x10) != 0;
        d.dwLocalisation = le16(e + 26) | (h->fattype == 32 ? le16(e + 20) << 16 : 0);
        d.dwSize = d.dwTrueSize = le32(e + 28);
        addent(v, n, &d);
    }
}

/* ---------- ISO 9660 ---------- */

static void isolist(IMA *h, uint8_t *b, uint32_t len, DIRINFO **v, uint32_t *n)
{
    DIRINFO d;
    for (uint32_t i = 0; i < len;) {
        uint8_t *r = b + i;
        int nl = r[32];
        char *dot;
        size_t bl, el;
        if (!r[0]) {
            i = (i / 2048 + 1) * 2048;
            continue;
        }
        if (r[0] < 34 || i + r[0] > len || 33 + nl > r[0])
            break;
        i += r[0];
        memset(&d, 0, sizeof d);
        if (nl == 1 && r[33] <= 1) {
            if (!h->depth)
                continue;
            strcpy(d.longname, r[33] ? ".." : ".");
        } else {
            memcpy(d.longname, r + 33, nl);
            if ((dot = strchr(d.longname, ';')))
                *dot = 0;
            if (d.longname[strlen(d.longname) - 1] == '.')
                d.longname[strlen(d.longname) - 1] = 0;
        }
        snprintf(d.szCompactName, sizeof d.szCompactName, "%s", d.longname);
        memset(d.nom, ' ', 11);
        dot = strrchr(d.longname, '.');
        if (dot == d.longname)
            dot = NULL;
        bl = dot ? (size_t)(dot - d.longname) : strlen(d.longname);
        el = dot ? strlen(dot + 1) : 0;
        memcpy(d.nom, d.longname, bl > 8 ? 8 : bl);
        memcpy(d.ext, dot ? dot + 1 : "", el > 3 ? 3 : el);
        d.fIsSubDir = (r[25] & 2) != 0;
        d.bAttr = (d.fIsSubDir ? 0x10 : 0x20) | (r[25] & 1 ? 0x02 : 0) | 0x01;
        d.DosDate = (r[18] > 80 ? r[18] - 80 : 0) << 9 | r[19] << 5 | r[20];
        d.DosTime = r[21] << 11 | r[22] << 5 | r[23] / 2;
        d.dwLocalisation = le32(r + 2);
        d.dwSize = d.dwTrueSize = le32(r + 10);
        addent(v, n, &d);
    }
}

/* ---------- folders ---------- */

/* The entries of the current folder in directory order. */
static uint32_t list(IMA *h, DIRINFO **v)
{
    uint32_t len, n = 0;
    uint8_t *b = rawdir(h, &h->dir[h->depth], &len);
    *v = NULL;
    (h->iso ? isolist : fatlist)(h, b, len, v, &n);
    free(b);
    return n;
}

static int rank(const char *s) { return !strcmp(s, ".") ? 0 : !strcmp(s, "..") ? 1 : 2; }

static int byname(const void *a, const void *b)
{
    const DIRINFO *x = a, *y = b;
    int r = rank(x->longname) - rank(y->longname);
    return r ? r : strcasecmp(x->longname, y->longname);
}

static uint32_t sorted(IMA *h, uint8_t sort, DIRINFO **v)
{
    uint32_t n = list(h, v);
    if (sort == 73)
        qsort(*v, n, sizeof **v, byname);
    return n;
}

static BOOL up(IMA *h)
{
    if (!h->depth)
        return 0;
    h->depth--;
    return 1;
}

static BOOL enter(IMA *h, DIRINFO *d)
{
    LEVEL *l;
    if (!d->fIsSubDir || h->depth + 1 >= MAXDEPTH)
        return 0;
    if (!strcmp(d->longname, "."))
        return 1;
    if (!strcmp(d->longname, ".."))
        return up(h);
    l = &h->dir[++h->depth];
    l->start = d->dwLocalisation;
    l->size = d->dwSize;
    strcpy(l->name, d->longname);
    return 1;
}

BOOL ChDir(void *p, uint8_t mode)
{
    IMA *h = ok(p);
    if (!h || (mode != 50 && mode != 51))
        return 0;
    if (mode == 51)
        return up(h);
    h->depth = 0;
    return 1;
}

BOOL ChDirPos(void *p, uint8_t mode, uint32_t pos)
{
    IMA *h = ok(p);
    DIRINFO *v;
    BOOL r;
    if (!h || mode != 52)
        return ChDir(p, mode);
    r = pos < list(h, &v) && enter(h, &v[pos]);
    free(v);
    return r;
}

BOOL ChszDir(void *p, const char *name)
{
    IMA *h = ok(p);
    DIRINFO *v;
    uint32_t n, i;
    BOOL r = 0;
    if (!h || !name)
        return 0;
    n = list(h, &v);
    for (i = 0; i < n; i++)
        if (v[i].fIsSubDir && (!strcasecmp(v[i].longname, name) || !strcasecmp(v[i].szCompactName, name))) {
            r = enter(h, &v[i]);
            break;
        }
    free(v);
    return r;
}

BOOL GetCurDir(void *p, char *buf, uint32_t max)
{
    IMA *h = ok(p);
    if (!h || !buf || !max)
        return 0;
    buf[0] = 0;
    for (int i = 1; i <= h->depth; i++)
        snprintf(buf + strlen(buf), max - strlen(buf), "\\%s", h->dir[i].name);
    return 1;
}

int GetNbEntryCurDir(void *p)
{
    IMA *h = ok(p);
    DIRINFO *v;
    uint32_t n;
    if (!h)
        return 0;
    n = list(h, &v);
    free(v);
    return n;
}

BOOL GetDirInfo(void *p, DIRINFO *di, uint8_t sort)
{
    IMA *h = ok(p);
    DIRINFO *v;
    uint32_t n;
    if (!h || !di)
        return 0;
    n = sorted(h, sort, &v);
    memcpy(di, v, n * sizeof *v);
    free(v);
    return 1;
}

BOOL RefreshInternalBufferDirInfo(void *p, uint8_t sort, uint32_t *n)
{
    IMA *h = ok(p);
    if (!h)
        return 0;
    free(h->snap);
    h->nsnap = sorted(h, sort, &h->snap);
    if (n)
        *n = h->nsnap;
    return 1;
}

BOOL GetBufferDirInfoItem(void *p, DIRINFO *d, uint32_t i)
{
    IMA *h = ok(p);
    if (!h || !d || i >= h->nsnap)
        return 0;
    *d = h->snap[i];
    return 1;
}

/* ---------- extraction ---------- */

/* Memory below 2 GiB, since the C# callback takes lpParam as an int. */
static void *lowalloc(size_t n)
{
    for (uintptr_t a = 0x10000000; a < 0x80000000; a += 0x10000000) {
        void *p = mmap((void *)a, n, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
        if (p == (void *)a)
            return p;
        if (p != MAP_FAILED)
            munmap(p, n);
    }
    return NULL;
}

/* Reads the next n bytes of a file entry; *c and *cpos walk its clusters or extent. */
static int fileread(IMA *h, uint32_t *c, uint64_t *cpos, uint8_t *buf, uint32_t n)
{
    uint32_t cs = h->bps * h->spc, got = 0, take;
    if (h->iso) {
        *cpos += n;
        return rd(h, (uint64_t)*c * 2048 + *cpos - n, buf, n);
    }
    while (got < n) {
        if (*cpos == cs)
            *c = fatget(h, *c), *cpos = 0;
        if (lastclus(h, *c))
            return 0;
        take = n - got < cs - *cpos ? n - got : cs - (uint32_t)*cpos;
        if (!rd(h, clusoff(h, *c) + *cpos, buf + got, take))
            return 0;
        got += take;
        *cpos += take;
    }
    return 1;
}

static BOOL extract(void *p, uint32_t pos, const char *path, char *fullName, WimCB cb, void *usr,
                    WimWrCB wcb, uint32_t max, void *wusr)
{
    IMA *h = ok(p);
    DIRINFO *v, d;
    char *target = NULL;
    FILE *out = NULL;
    PROGRESSFILE_SUPINFO *info = NULL;
    size_t infosize = 0;
    uint8_t *buf;
    uint32_t c, done = 0, chunk = wcb && max && max < BUFSIZE ? max : BUFSIZE;
    uint64_t cpos = 0;
    BOOL r = 1;
    if (!h || pos >= list(h, &v) || v[pos].fIsSubDir) {
        if (h)
            free(v);
        return 0;
    }
    d = v[pos];
    free(v);
    if (!wcb) {
        size_t pl = path ? strlen(path) : 0;
        target = malloc(pl + strlen(d.longname) + 2);
        sprintf(target, "%s%s%s", pl ? path : "", pl && path[pl - 1] != '/' ? "/" : "", d.longname);
        if (!(out = fopen(target, "wb"))) {
            free(target);
            return 0;
        }
    }
    if (fullName)
        strcpy(fullName, d.longname);
    if (cb) {
        infosize = sizeof *info + strlen(target ? target : "") + strlen(d.longname) + 2;
        if (!(info = lowalloc(infosize)))
            r = 0;
        else {
            info->dwSizeStruct = sizeof *info;
            info->dwTotalSize = d.dwSize;
            info->lpszName = strcpy((char *)(info + 1), target ? target : "");
            info->lpszFullName = strcpy(info->lpszName + strlen(info->lpszName) + 1, d.longname);
            r = cb(EV_PROGRESSPERCENT, 0, 0, info, usr) != 2;
        }
    }
    buf = calloc(BUFSIZE, 1);
    c = d.dwLocalisation;
    while (r && done < d.dwSize) {
        uint32_t k = d.dwSize - done < chunk ? d.dwSize - done : chunk;
        r = fileread(h, &c, &cpos, buf, k) && (wcb ? wcb(buf, k, wusr) : fwrite(buf, 1, k, out) == k);
        done += k;
        if (r && info) {
            info->dwCurrentPos = done;
            r = cb(EV_PROGRESSPERCENT, (uint32_t)((uint64_t)done * 100 / d.dwSize), 0, info, usr) != 2;
        }
    }
    if (r && info && !d.dwSize)
        r = cb(EV_PROGRESSPERCENT, 100, 0, info, usr) != 2;
    free(buf);
    if (info)
        munmap(info, infosize);
    if (out && fclose(out))
        r = 0;
    if (out && !r)
        remove(target);
    free(target);
    return r;
}

BOOL ExtractFile(void *p, uint32_t pos, const char *path, char *fullName)
{
    return extract(p, pos, path, fullName, NULL, NULL, NULL, 0, NULL);
}

BOOL ExtractFileCB(void *p, WimCB cb, void *usr, uint32_t pos, const char *path, char *fullName)
{
    return extract(p, pos, path, fullName, cb, usr, NULL, 0, NULL);
}

BOOL ExtractFileVirtual(void *p, WimWrCB wcb, uint32_t max, void *usr, uint32_t pos, const char *path, char *fullName)
{
    return wcb && extract(p, pos, path, fullName, NULL, NULL, wcb, max, usr);
}

/* ---------- handles ---------- */

void DeleteIma(void *p)
{
    IMA *h = p;
    if (!h)
        return;
    if (h->f)
        fclose(h->f);
    if (!h->mem)
        free(h->fat);
    free(h->mem);
    free(h->snap);
    free(h);
}

int MakePartitionList(const char *fn, const char *password, uint32_t *found, uint32_t *fat32, uint32_t max, PARTDESC *list)
{
    uint8_t b[512];
    uint32_t n = 0, n32 = 0;
    FILE *f = fopen(fn, "rb");
    if (f && fread(b, 1, 512, f) == 512 && b[510] == 0x55 && b[511] == 0xAA)
        for (int i = 0; i < 4 && n < max; i++) {
            uint8_t *e = b + 446 + i * 16, t = e[4];
            PARTDESC *d = &list[n];
            if (!t || t == 0x05 || t == 0x0F)
                continue;
            memset(d, 0, sizeof *d);
            memcpy(d->part, e, 16);
            d->dwPosPartition = le32(e + 8);
            d->fIsFat32 = t == 0x0B || t == 0x0C;
            d->fIsFat = d->fIsFat32 || t == 0x01 || t == 0x04 || t == 0x06 || t == 0x0E;
            d->fIsNtfs = t == 0x07;
            d->fIsLinux = t == 0x83;
            n32 += d->fIsFat32;
            n++;
        }
    if (f)
        fclose(f);
    if (found)
        *found = n;
    if (fat32)
        *fat32 = n32;
    return n;
}

void *OpenLargeImageFile(void *hWnd, const char *fn, uint32_t low, uint32_t high, BOOL readOnly)
{
    IMA *h = calloc(1, sizeof *h);
    h->base = (uint64_t)high << 32 | low;
    if ((h->f = fopen(fn, "rb")) && mountfat(h))
        return h;
    DeleteIma(h);
    return NULL;
}

void *CreateCDIsoIma(const char *fn)
{
    IMA *h = calloc(1, sizeof *h);
    uint8_t b[2048];
    int n = 32;
    h->iso = 1;
    if ((h->f = fopen(fn, "rb")) && rd(h, 16 * 2048, b, 2048) && b[0] == 1 && !memcmp(b + 1, "CD001", 5)) {
        while (n && b[40 + n - 1] == ' ')
            n--;
        memcpy(h->label, b + 40, n);
        h->dir[0].start = le32(b + 158);
        h->dir[0].size = le32(b + 166);
        h->mounted = 1;
        return h;
    }
    DeleteIma(h);
    return NULL;
}

BOOL GetLabel(void *p, char *buf)
{
    IMA *h = ok(p);
    uint32_t len, i;
    int n;
    uint8_t *b;
    if (!h || !buf)
        return 0;
    buf[0] = 0;
    if (h->iso)
        strcpy(buf, h->label);
    else {
        b = rawdir(h, &h->dir[0], &len);
        for (i = 0; i + 32 <= len && b[i]; i += 32)
            if (b[i] != 0xE5 && (b[i + 11] & 0x3F) != 0x0F && b[i + 11] & 0x08) {
                snprintf(buf, 12, "%.11s", (char *)b + i);
                break;
            }
        free(b);
    }
    for (n = strlen(buf); n && buf[n - 1] == ' '; n--)
        buf[n - 1] = 0;
    return 1;
}

/* ---------- images in memory ---------- */

void *CreateMemFatHima(void) { return calloc(1, sizeof(IMA)); }

/* Takes an image into a memory handle; FALSE unless a FAT boot sector is found. */
static BOOL takemem(IMA *h, uint8_t *m, size_t size)
{
    free(h->mem);
    free(h->snap);
    h->snap = NULL;
    h->nsnap = 0;
    h->mem = m;
    h->memsize = size;
    h->fat = NULL;
    h->mounted = 0;
    return m && mountfat(h);
}

/* sectors, sectors a cluster, root entries, media, FAT sectors, sectors a track, heads */
static const uint16_t geometry[11][7] = {
    {320, 1, 64, 0xFE, 1, 8, 1},   {360, 1, 64, 0xFC, 2, 9, 1},    {640, 2, 112, 0xFF, 1, 8, 2},
    {720, 2, 112, 0xFD, 2, 9, 2},  {1440, 2, 112, 0xF9, 3, 9, 2},  {2400, 1, 224, 0xF9, 7, 15, 2},
    {2880, 1, 224, 0xF0, 9, 18, 2}, {5760, 2, 240, 0xF0, 9, 36, 2}, {3360, 4, 16, 0xF0, 3, 21, 2},
    {3360, 2, 16, 0xF0, 5, 21, 2}, {3360, 1, 224, 0xF0, 10, 21, 2}};

BOOL MakeEmptyImage(void *p, int type)
{
    IMA *h = p;
    const uint16_t *g;
    uint8_t *m;
    if (!h || h->f || h->iso || type < 0 || type > 10)
        return 0;
    g = geometry[type];
    m = calloc((size_t)g[0] * 512, 1);
    memcpy(m, "\xEB\x3C\x90MSDOS5.0", 11);
    put16(m + 11, 512);
    m[13] = g[1];
    put16(m + 14, 1);
    m[16] = 2;
    put16(m + 17, g[2]);
    put16(m + 19, g[0]);
    m[21] = g[3];
    put16(m + 22, g[4]);
    put16(m + 24, g[5]);
    put16(m + 26, g[6]);
    m[38] = 0x29;
    put32(m + 39, (uint32_t)time(NULL));
    memcpy(m + 43, "NO NAME    FAT12   ", 19);
    m[510] = 0x55;
    m[511] = 0xAA;
    for (int i = 0; i < 2; i++) {
        uint8_t *fat = m + (1 + i * g[4]) * 512;
        fat[0] = g[3];
        fat[1] = fat[2] = 0xFF;
    }
    return takemem(h, m, (size_t)g[0] * 512);
}

/* The first member of a zip file, stored or deflated. */
static uint8_t *unzip(const uint8_t *z, size_t len, size_t *out)
{
    uint32_t method = le16(z + 8), csize = le32(z + 18), usize = le32(z + 22);
    size_t at = 30 + le16(z + 26) + le16(z + 28);
    uint8_t *u;
    z_stream s;
    if (at + csize > len || !(u = malloc(usize + 1)))
        return NULL;
    memset(&s, 0, sizeof s);
    if (method == 0 && csize == usize)
        memcpy(u, z + at, usize);
    else if (method != 8 || inflateInit2(&s, -MAX_WBITS) != Z_OK)
        return free(u), NULL;
    else {
        s.next_in = (uint8_t *)z + at;
        s.avail_in = csize;
        s.next_out = u;
        s.avail_out = usize;
        method = inflate(&s, Z_FINISH) == Z_STREAM_END && s.total_out == usize;
        inflateEnd(&s);
        if (!method)
            return free(u), NULL;
    }
    *out = usize;
    return u;
}

BOOL ReadImaFile(void *p, void *hWnd, const char *fn, BOOL *compr, uint32_t pos)
{
    IMA *h = p;
    FILE *f;
    uint8_t *d, *u;
    long len;
    size_t ulen = 0;
    int zip;
    if (!h || h->f || h->iso || !fn || !(f = fopen(fn, "rb")))
        return 0;
    fseek(f, 0, SEEK_END);
    len = ftell(f) - (long)pos;
    d = len > 0 ? malloc(len) : NULL;
    if (d && (fseek(f, pos, SEEK_SET) || fread(d, 1, len, f) != (size_t)len))
        free(d), d = NULL;
    fclose(f);
    zip = d && len >= 30 && !memcmp(d, "PK\3\4", 4);
    if (compr)
        *compr = zip;
    if (zip) {
        u = unzip(d, len, &ulen);
        free(d);
        return takemem(h, u, ulen);
    }
    return takemem(h, d, len);
}

BOOL WriteImaFile(void *p, void *hWnd, const char *fn, BOOL fTruncate, BOOL fCompr, int level, uint32_t pos, const char *nameInCompr)
{
    IMA *h = ok(p);
    int fd;
    BOOL r;
    if (!h || !h->mem || fCompr || !fn || (fd = open(fn, O_WRONLY | O_CREAT | (fTruncate ? O_TRUNC : 0), 0644)) < 0)
        return 0;
    r = pwrite(fd, h->mem, h->memsize, pos) == (ssize_t)h->memsize;
    return !close(fd) && r;
}

BOOL SetLabel(void *p, const char *label)
{
    IMA *h = ok(p);
    uint8_t name[11], *b, *e;
    uint32_t len, i, slot = UINT32_MAX;
    if (!h || !label)
        return 0;
    if (h->iso) {
        snprintf(h->label, sizeof h->label, "%s", label);
        return 1;
    }
    if (!h->mem)
        return 0;
    memset(name, ' ', 11);
    for (i = 0; i < 11 && label[i]; i++)
        name[i] = toupper((unsigned char)label[i]);
    b = rawdir(h, &h->dir[0], &len);
    for (i = 0; i + 32 <= len; i += 32) {
        if (b[i] && b[i] != 0xE5 && (b[i + 11] & 0x3F) != 0x0F && b[i + 11] & 0x08) {
            slot = i / 32;
            break;
        }
        if ((!b[i] || b[i] == 0xE5) && slot == UINT32_MAX)
            slot = i / 32;
    }
    free(b);
    if (slot == UINT32_MAX || !slotoff(h, &h->dir[0], slot))
        return 0;
    e = h->mem + slotoff(h, &h->dir[0], slot);
    memset(e, 0, 32);
    memcpy(e, name, 11);
    e[11] = 0x08;
    memcpy(h->mem + (h->fattype == 32 ? 71 : 43), name, 11);
    return 1;
}

/* A character allowed in a short name. */
static int shortchar(char c)
{
    return (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') || (c && strchr("!#$%&'()-@^_`{}~", c));
}

/* Fills the 11 bytes of a short name when name is a valid upper-case 8.3 name. */
static int valid83(const char *name, uint8_t *sn)
{
    const char *dot = strchr(name, '.');
    size_t n = dot ? (size_t)(dot - name) : strlen(name), e = dot ? strlen(dot + 1) : 0;
    if (!n || n > 8 || e > 3 || (dot && (!e || strchr(dot + 1, '.'))))
        return 0;
    for (const char *s = name; *s; s++)
        if (s != dot && !shortchar(*s))
            return 0;
    memset(sn, ' ', 11);
    memcpy(sn, name, n);
    memcpy(sn + 8, dot ? dot + 1 : "", e);
    return 1;
}

/* NAME~k.EXT from a long name: the allowed characters, upper-cased. */
static void shortname(const char *name, int k, uint8_t *sn)
{
    const char *dot = strrchr(name, '.');
    char base[9], tail[12];
    int n = 0, e = 0, t = sprintf(tail, "~%d", k);
    memset(sn, ' ', 11);
    for (const char *s = name; *s && (!dot || s < dot) && n < 8 - t; s++) {
        char c = toupper((unsigned char)*s);
        if (shortchar(c))
            base[n++] = c;
    }
    memcpy(sn, base, n);
    memcpy(sn + n, tail, t);
    for (const char *s = dot ? dot + 1 : ""; *s && e < 3; s++) {
        char c = toupper((unsigned char)*s);
        if (shortchar(c))
            sn[8 + e++] = c;
    }
}

BOOL InjectFile(void *p, const char *fn, uint32_t *size, BOOL *tooBig, char *nameOut)
{
    IMA *h = ok(p);
    const char *name;
    uint8_t sn[11], *data = NULL, *e;
    uint16_t u[260];
    char cn[13];
    DIRINFO *v = NULL;
    uint32_t n = 0, i, cs, need, nfree = 0, *clus = NULL, len = 0, nu, nl, slot, run = 0;
    time_t now = time(NULL);
    struct tm *tm = localtime(&now);
    FILE *f;
    BOOL r = 0;
    if (tooBig)
        *tooBig = 0;
    if (!h || !h->mem || !fn || !(f = fopen(fn, "rb")))
        return 0;
    name = strrchr(fn, '/') ? strrchr(fn, '/') + 1 : fn;
    fseek(f, 0, SEEK_END);
    len = ftell(f);
    data = malloc(len + 1);
    fseek(f, 0, SEEK_SET);
    if (fread(data, 1, len, f) != len || !*name)
        goto done;
    if (size)
        *size = len;
    n = list(h, &v);
    for (i = 0; i < n; i++)
        if (!strcasecmp(v[i].longname, name) || !strcasecmp(v[i].szCompactName, name))
            goto done;
    nu = toutf16(u, 255, name);
    nl = valid83(name, sn) ? 0 : (nu + 12) / 13;
    for (int k = 1; nl && k < 1000000; k++) {
        shortname(name, k, sn);
        compact(cn, (char *)sn, (char *)sn + 8);
        for (i = 0; i < n && strcasecmp(v[i].szCompactName, cn); i++)
            ;
        if (i == n)
            break;
    }
    /* room: nl + 1 free slots in a row, and the clusters */
    for (slot = 0; run < nl + 1 && slotoff(h, &h->dir[h->depth], slot); slot++) {
        e = h->mem + slotoff(h, &h->dir[h->depth], slot);
        run = !e[0] || e[0] == 0xE5 ? run + 1 : 0;
    }
    cs = h->bps * h->spc;
    need = (len + cs - 1) / cs;
    clus = malloc((need + 1) * sizeof *clus);
    for (i = 2; i < h->nclus + 2 && nfree < need; i++)
        if (!fatget(h, i))
            clus[nfree++] = i;
    if (run < nl + 1 || nfree < need) {
        if (tooBig)
            *tooBig = 1;
        goto done;
    }
    for (i = 0; i < need; i++) {
        memcpy(h->mem + clusoff(h, clus[i]), data + i * cs, len - i * cs < cs ? len - i * cs : cs);
        fatset(h, clus[i], i + 1 < need ? clus[i + 1] : 0x0FFFFFFF);
    }
    slot -= nl + 1;
    for (i = nl; i > 0; i--) {
        e = h->mem + slotoff(h, &h->dir[h->depth], slot++);
        memset(e, 0, 32);
        e[0] = i | (i == nl ? 0x40 : 0);
        e[11] = 0x0F;
        e[13] = lfnsum(sn);
        for (int k = 0; k < 13; k++) {
            uint32_t at = (i - 1) * 13 + k;
            put16(e + lfnat[k], at < nu ? u[at] : at == nu ? 0 : 0xFFFF);
        }
    }
    e = h->mem + slotoff(h, &h->dir[h->depth], slot);
    memset(e, 0, 32);
    memcpy(e, sn, 11);
    e[11] = 0x20;
    put16(e + 22, tm->tm_hour << 11 | tm->tm_min << 5 | tm->tm_sec / 2);
    put16(e + 24, (tm->tm_year - 80) << 9 | (tm->tm_mon + 1) << 5 | tm->tm_mday);
    memcpy(e + 14, e + 22, 4);
    put16(e + 18, le16(e + 24));
    put16(e + 20, need ? clus[0] >> 16 : 0);
    put16(e + 26, need ? clus[0] : 0);
    put32(e + 28, len);
    if (nameOut)
        compact(nameOut, (char *)sn, (char *)sn + 8);
    r = 1;
done:
    fclose(f);
    free(data);
    free(clus);
    free(v);
    return r;
}
