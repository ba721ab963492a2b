/* Stand-in for the part of Windows' kernel32 that the program calls through Declare:
   the INI file functions GetPrivateProfileStringA/W and WritePrivateProfileStringA.
   Mono hands every string over as UTF-8, for the W entry point too; a backslash in a
   file name is a path separator, as on Windows. Build: cc -shared -fPIC -o libkernel32.so kernel32.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

struct line {
    size_t start, end, next;   /* the line without its line break; where the next one starts */
    const char *name, *value;  /* a section's or key's name, and a key's value; name NULL when neither */
    size_t name_len, value_len;
    int section;
};

static char *unix_path(const char *file)
{
    char *path = strdup(file), *p;
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    return path;
}

static char *read_file(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    char *data = NULL;
    *len = 0;
    if (f) {
        fseek(f, 0, SEEK_END);
        *len = ftell(f);
        fseek(f, 0, SEEK_SET);
        data = malloc(*len + 1);
        *len = fread(data, 1, *len, f);
        fclose(f);
    }
    return data;
}

static void trim(const char *data, size_t *s, size_t *e)
{
    while (*s < *e && (data[*s] == ' ' || data[*s] == '\t'))
        (*s)++;
    while (*e > *s && (data[*e - 1] == ' ' || data[*e - 1] == '\t' || data[*e - 1] == '\r'))
        (*e)--;
}

static size_t parse_line(const char *data, size_t len, size_t pos, struct line *l)
{
    const char *nl = memchr(data + pos, '\n', len - pos);
    size_t s = pos, e = nl ? (size_t)(nl - data) : len, q;
    l->start = pos;
    l->next = nl ? e + 1 : len;
    l->end = e > s && data[e - 1] == '\r' ? e - 1 : e;
    l->name = NULL;
    l->section = 0;
    trim(data, &s, &e);
    if (s < e && data[s] == '[') {
        for (q = ++s; q < e && data[q] != ']'; q++)
            ;
        e = q;
        l->section = 1;
    } else {
        for (q = s; q < e && data[q] != '='; q++)
            ;
        if (q == e)
            return l->next;
        size_t vs = q + 1, ve = e;
        trim(data, &vs, &ve);
        l->value = data + vs;
        l->value_len = ve - vs;
        e = q;
    }
    trim(data, &s, &e);
    l->name = data + s;
    l->name_len = e - s;
    return l->next;
}

static int same(const struct line *l, const char *name)
{
    return strlen(name) == l->name_len && strncasecmp(l->name, name, l->name_len) == 0;
}

/* A key's value, or lpDefault; with no key the section's key names, with no section the
   section names, each ended by a NUL. Returns the characters copied, without the last NUL. */
int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char *path = unix_path(file), *out = NULL;
    size_t len, pos = 0, n, out_len = 0;
    char *data = read_file(path, &len);
    int in = 0, found = 0, chars = 0;
    FILE *o = open_memstream(&out, &out_len);
    struct line l;

    while (data && pos < len && !found) {
        pos = parse_line(data, len, pos, &l);
        if (!l.name)
            continue;
        if (l.section) {
            in = app && same(&l, app);
            if (!app)
                fwrite(l.name, 1, l.name_len, o), fputc(0, o);
        } else if (in && !key) {
            fwrite(l.name, 1, l.name_len, o), fputc(0, o);
        } else if (in && same(&l, key)) {
            fwrite(l.value, 1, l.value_len, o);
            found = 1;
        }
    }
    if (app && key && !found && def)
        fputs(def, o);
    fclose(o);
    if (size > 0) {
        n = out_len < (size_t)size - 1 ? out_len : (size_t)size - 1;
        while (n > 0 && n < out_len && (out[n] & 0xC0) == 0x80)
            n--;
        memcpy(buf, out, n);
        buf[n] = 0;
        for (pos = 0; pos < n; pos++)
            chars += (out[pos] & 0xC0) != 0x80;
    }
    free(out);
    free(data);
    free(path);
    return chars;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    return GetPrivateProfileStringA(app, key, def, buf, size, file);
}

/* Sets key=value in the section, adding the file, section and key as needed. */
int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char *path = unix_path(file);
    size_t len, pos = 0, from, to;
    char *data = read_file(path, &len);
    int in = 0, seen = 0, key_found = 0;
    struct line l;
    FILE *f;
    int ok = 0;

    from = to = len;
    while (data && pos < len && !key_found) {
        pos = parse_line(data, len, pos, &l);
        if (l.name && l.section) {
            in = !seen && same(&l, app);
            seen |= in;
            if (in)
                from = to = l.next;
        } else if (in && l.name && same(&l, key)) {
            from = l.start;
            to = l.end;
            key_found = 1;
        } else if (in && l.start < l.end) {
            from = to = l.next;
        }
    }
    f = fopen(path, "wb");
    if (f) {
        fwrite(data ? data : "", 1, from, f);
        if (!key_found && from == len && len > 0 && data[len - 1] != '\n')
            fputc('\n', f);
        if (!seen)
            fprintf(f, "[%s]\n", app);
        fprintf(f, key_found ? "%s=%s" : "%s=%s\n", key, value);
        fwrite(data ? data + to : "", 1, len - to, f);
        ok = fclose(f) == 0;
    }
    free(data);
    free(path);
    return ok;
}
