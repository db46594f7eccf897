/*
 * Stand-in for the INI-file calls of Windows' kernel32.dll, which does not exist here:
 * GetPrivateProfileString (the Auto/TCHAR form: UTF-8 text under Mono on Linux),
 * GetPrivateProfileStringW and WritePrivateProfileStringW (UTF-16 text).
 * It does the real work on real INI files (kept as UTF-8 text), as Windows does for these calls:
 * read one key (the default when missing, surrounding quotes dropped), list a section's keys (no key),
 * list the sections (no section) as double-NUL-terminated lists, write a key (creating the file or
 * section), delete a key (no value), delete every section of that name (no key). Names match without
 * regard to case; a backslash in a path is taken as a folder separator.
 * Mono finds it as libkernel32.so beside the program; Directory.Build.targets builds and copies it.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <locale.h>
#include <wctype.h>

typedef struct { const char *s; size_t n; } span;
typedef struct { char *p; size_t n, cap; } buf;

static void put(buf *b, const char *s, size_t n)
{
    if (b->n + n + 1 > b->cap) {
        b->cap = (b->n + n + 1) * 2;
        b->p = realloc(b->p, b->cap);
    }
    memcpy(b->p + b->n, s, n);
    b->n += n;
    b->p[b->n] = 0;
}

static int blank(char c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n' || c == '\v' || c == '\f' || c == 0x1a; }

static span trim(const char *s, size_t n)
{
    while (n && blank(*s)) { s++; n--; }
    while (n && blank(s[n - 1])) n--;
    span r = { s, n };
    return r;
}

/* One code point of UTF-8 text, moving past it. */
static uint32_t decode(const char **p, const char *end)
{
    const unsigned char *u = (const unsigned char *)*p;
    uint32_t c = *u++;
    int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
    if (more) c &= 0x3F >> more;
    for (; more-- && (const char *)u < end; u++) c = c << 6 | (*u & 63);
    *p = (const char *)u;
    return c;
}

/* Names match as Windows matches them: without regard to case (Unicode case through C.UTF-8). */
static int same(span a, const char *b)
{
    static locale_t loc;
    const char *p = a.s, *pe = a.s + a.n, *q = b, *qe = b + strlen(b);
    if (!loc) loc = newlocale(LC_CTYPE_MASK, "C.UTF-8", (locale_t)0);
    while (p < pe && q < qe) {
        wint_t x = decode(&p, pe), y = decode(&q, qe);
        if (x != y && (!loc || towlower_l(x, loc) != towlower_l(y, loc))) return 0;
    }
    return p == pe && q == qe;
}

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

/* The whole file, or NULL when it cannot be read. A UTF-8 byte order mark is skipped by the parser. */
static char *load(const char *path, size_t *len)
{
    char *name, *data = NULL;
    FILE *f;
    *len = 0;
    if (!path) return NULL;
    name = unix_path(path);
    f = fopen(name, "rb");
    free(name);
    if (!f) return NULL;
    buf b = { 0 };
    char chunk[8192];
    size_t n;
    put(&b, "", 0);
    while ((n = fread(chunk, 1, sizeof chunk, f)) > 0) put(&b, chunk, n);
    fclose(f);
    data = b.p;
    *len = b.n;
    return data;
}

/* One line of the file: its text (no line break), where it starts and where the next one starts. */
typedef struct { size_t start, next; span text; int header; span name; int has_value; span value; } line;

static int next_line(const char *d, size_t len, size_t pos, line *l)
{
    if (pos >= len) return 0;
    if (pos == 0 && len >= 3 && memcmp(d, "\xEF\xBB\xBF", 3) == 0) pos = 3;
    size_t e = pos;
    while (e < len && d[e] != '\n') e++;
    l->start = pos;
    l->next = e < len ? e + 1 : e;
    l->text = trim(d + pos, e - pos);
    l->header = 0;
    l->has_value = 0;
    l->name = l->text;
    if (l->text.n && l->text.s[0] == '[') {
        const char *close = NULL, *c;
        for (c = l->text.s; c < l->text.s + l->text.n; c++) if (*c == ']') close = c;
        if (close) {
            l->header = 1;
            l->name.s = l->text.s + 1;
            l->name.n = close - l->name.s;
        }
        return 1;
    }
    const char *eq = memchr(l->text.s, '=', l->text.n);
    if (eq) {
        l->has_value = 1;
        l->name = trim(l->text.s, eq - l->text.s);
        l->value = trim(eq + 1, l->text.s + l->text.n - eq - 1);
    }
    return 1;
}

/*
 * The result of a read, as UTF-8: one value (list = 0), or names each ended by a NUL (list = 1).
 */
static int profile_get(const char *sec, const char *key, const char *def, const char *file, buf *out)
{
    size_t len, pos = 0;
    char *d = load(file, &len);
    span dv = { def ? def : "", def ? strlen(def) : 0 };
    line l;
    int list = 0, in = 0, found = 0;
    put(out, "", 0);
    if (d && !sec) {
        list = 1;
        for (; next_line(d, len, pos, &l); pos = l.next)
            if (l.header && l.name.n) { put(out, l.name.s, l.name.n); put(out, "", 1); }
    } else if (d && (!key || *key)) {
        in = sec[0] == 0;
        for (; next_line(d, len, pos, &l) && !found; pos = l.next) {
            if (l.header) {
                if (in) break;
                in = same(l.name, sec);
            } else if (in && l.has_value && l.name.n && l.name.s[0] != ';') {
                if (!key) {
                    list = 1;
                    put(out, l.name.s, l.name.n);
                    put(out, "", 1);
                } else if (same(l.name, key)) {
                    span v = l.value;
                    if (v.n >= 2 && (v.s[0] == '"' || v.s[0] == '\'') && v.s[v.n - 1] == v.s[0]) { v.s++; v.n -= 2; }
                    put(out, v.s, v.n);
                    found = 1;
                }
            }
        }
        if (!found && !out->n) list = 0;
    }
    if (!list && !found) {
        /* The default, with trailing blanks dropped as Windows does. */
        while (dv.n && blank(dv.s[dv.n - 1])) dv.n--;
        out->n = 0;
        put(out, dv.s, dv.n);
    }
    free(d);
    return list;
}

/* Copies a result into the caller's buffer of size units (1 or 2 bytes each) as Windows does. */
static int copy_out(void *dst, int unit, const void *src, int n, int size, int list)
{
    char *o = dst;
    if (!dst || size <= 0) return 0;
    if (list) {
        if (n + 1 <= size) {
            memcpy(o, src, (size_t)n * unit);
            memset(o + (size_t)n * unit, 0, unit);
            return n;
        }
        if (size < 2) { memset(o, 0, unit); return 0; }
        memcpy(o, src, (size_t)(size - 2) * unit);
        memset(o + (size_t)(size - 2) * unit, 0, 2 * unit);
        return size - 2;
    }
    if (n > size - 1) {
        n = size - 1;
        if (unit == 1) while (n > 0 && (((const unsigned char *)src)[n] & 0xC0) == 0x80) n--;
        else if (n > 0 && (((const uint16_t *)src)[n - 1] & 0xFC00) == 0xD800) n--;
    }
    memcpy(o, src, (size_t)n * unit);
    memset(o + (size_t)n * unit, 0, unit);
    return n;
}

/* UTF-16 (NUL-ended) to a new UTF-8 string; NULL stays NULL. */
static char *from16(const uint16_t *w)
{
    if (!w) return NULL;
    buf b = { 0 };
    put(&b, "", 0);
    for (; *w; w++) {
        uint32_t c = *w;
        char e[4];
        if ((c & 0xFC00) == 0xD800 && (w[1] & 0xFC00) == 0xDC00) { c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00); w++; }
        if (c < 0x80) { e[0] = (char)c; put(&b, e, 1); }
        else if (c < 0x800) { e[0] = (char)(0xC0 | c >> 6); e[1] = (char)(0x80 | (c & 63)); put(&b, e, 2); }
        else if (c < 0x10000) { e[0] = (char)(0xE0 | c >> 12); e[1] = (char)(0x80 | (c >> 6 & 63)); e[2] = (char)(0x80 | (c & 63)); put(&b, e, 3); }
        else { e[0] = (char)(0xF0 | c >> 18); e[1] = (char)(0x80 | (c >> 12 & 63)); e[2] = (char)(0x80 | (c >> 6 & 63)); e[3] = (char)(0x80 | (c & 63)); put(&b, e, 4); }
    }
    return b.p;
}

/* n bytes of UTF-8 (NULs kept) to UTF-16; returns the count of units. */
static int to16(const char *s, int n, uint16_t *w)
{
    const char *e = s + n;
    int k = 0;
    while (s < e) {
        uint32_t c = decode(&s, e);
        if (c >= 0x10000) { c -= 0x10000; w[k++] = (uint16_t)(0xD800 + (c >> 10)); w[k++] = (uint16_t)(0xDC00 + (c & 0x3FF)); }
        else w[k++] = (uint16_t)c;
    }
    return k;
}

int GetPrivateProfileString(const char *sec, const char *key, const char *def, char *ret, int size, const char *file)
{
    buf out = { 0 };
    int list = profile_get(sec, key, def, file, &out);
    int n = copy_out(ret, 1, out.p, (int)out.n, size, list);
    free(out.p);
    return n;
}

int GetPrivateProfileStringW(const uint16_t *sec, const uint16_t *key, const uint16_t *def, uint16_t *ret, int size, const uint16_t *file)
{
    char *s = from16(sec), *k = from16(key), *d = from16(def), *f = from16(file);
    buf out = { 0 };
    int list = profile_get(s, k, d, f, &out);
    uint16_t *w = malloc((out.n + 1) * sizeof *w);
    int n = copy_out(ret, 2, w, to16(out.p, (int)out.n, w), size, list);
    free(w); free(out.p); free(s); free(k); free(d); free(f);
    return n;
}

/* Writes, or deletes when value or key is NULL; returns nonzero on success as Windows does. */
static int profile_set(const char *sec, const char *key, const char *val, const char *file)
{
    size_t len, pos = 0;
    if (!sec || !file) return 0;
    char *d = load(file, &len);
    const char *nl = d && strstr(d, "\r\n") ? "\r\n" : d && strchr(d, '\n') ? "\n" : "\r\n";
    buf o = { 0 };
    line l;
    int in = sec[0] == 0, seen = 0, done = 0, changed = 0;
    size_t insert_at = d && len >= 3 && memcmp(d, "\xEF\xBB\xBF", 3) == 0 ? 3 : 0;
    if (val) while (blank(*val)) val++;
    put(&o, d ? d : "", insert_at);
    for (; d && next_line(d, len, pos, &l); pos = l.next) {
        if (l.header) {
            if (in && key && val && !done) {
                /* The key was not in its section: add it after the section's last line. */
                size_t tail = o.n - (l.start - insert_at);
                buf t = { 0 };
                put(&t, o.p + tail, o.n - tail);
                o.n = tail;
                put(&o, key, strlen(key)); put(&o, "=", 1); put(&o, val, strlen(val)); put(&o, nl, strlen(nl));
                put(&o, t.p, t.n);
                free(t.p);
                done = changed = 1;
            }
            in = !done && same(l.name, sec);
            if (in) seen = 1;
            if (in && !key) { changed = 1; continue; }
        } else if (in && !key) {
            continue;
        } else if (in && !done && l.has_value && same(l.name, key)) {
            done = 1;
            if (!val) { changed = 1; continue; }
            if (strlen(val) == l.value.n && memcmp(val, l.value.s, l.value.n) == 0) { put(&o, d + l.start, l.next - l.start); continue; }
            put(&o, d + l.start, l.name.s + l.name.n - (d + l.start));
            put(&o, "=", 1); put(&o, val, strlen(val)); put(&o, nl, strlen(nl));
            changed = 1;
            continue;
        }
        put(&o, d + l.start, l.next - l.start);
        if (in && l.text.n) insert_at = l.next;
        if (in && l.header) insert_at = l.next;
    }
    if (in && key && val && !done) {
        size_t tail = o.n - ((d ? len : 0) - insert_at);
        buf t = { 0 };
        put(&t, o.p + tail, o.n - tail);
        o.n = tail;
        if (o.n && o.p[o.n - 1] != '\n') put(&o, nl, strlen(nl));
        put(&o, key, strlen(key)); put(&o, "=", 1); put(&o, val, strlen(val)); put(&o, nl, strlen(nl));
        put(&o, t.p, t.n);
        free(t.p);
        done = changed = 1;
    }
    if (!seen && key && val && !done) {
        if (o.n && o.p[o.n - 1] != '\n') put(&o, nl, strlen(nl));
        put(&o, "[", 1); put(&o, sec, strlen(sec)); put(&o, "]", 1); put(&o, nl, strlen(nl));
        put(&o, key, strlen(key)); put(&o, "=", 1); put(&o, val, strlen(val)); put(&o, nl, strlen(nl));
        changed = 1;
    }
    int ok = 1;
    if (changed) {
        char *name = unix_path(file);
        FILE *f = fopen(name, "wb");
        free(name);
        ok = f && fwrite(o.p, 1, o.n, f) == o.n;
        if (f && fclose(f)) ok = 0;
    }
    free(o.p);
    free(d);
    return ok;
}

int WritePrivateProfileStringW(const uint16_t *sec, const uint16_t *key, const uint16_t *val, const uint16_t *file)
{
    char *s = from16(sec), *k = from16(key), *v = from16(val), *f = from16(file);
    int ok = profile_set(s, k, v, f);
    free(s); free(k); free(v); free(f);
    return ok;
}
