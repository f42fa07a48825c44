/*
 * Stand-in for the Windows DLLs that albeVo calls through Declare, for Linux under Mono.
 * src/App.config maps KERNEL32.DLL and ole32 to the library built from this file.
 *
 * KERNEL32.DLL: GetPrivateProfileStringA and WritePrivateProfileStringA read and write INI
 * files. Paths are Windows paths, where a backslash separates folders. Section and key names
 * match without regard to case. Writing a NULL string removes the key.
 * ole32: this machine has no COM, so GetRunningObjectTable and CreateBindCtx return a failure
 * HRESULT and no object.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define E_FAIL ((int)0x80004005)

typedef struct { char *start; size_t len; } Span;

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

/* The whole file as one NUL-terminated buffer, or NULL when it cannot be read. */
static char *read_file(const char *path, size_t *size)
{
    char *name = unix_path(path), *buf = NULL;
    FILE *f = fopen(name, "rb");
    free(name);
    *size = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *size = (size_t)ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(*size + 1);
    *size = fread(buf, 1, *size, f);
    buf[*size] = '\0';
    fclose(f);
    return buf;
}

/* Trims blanks and the line ending from both ends. */
static Span trim(char *start, size_t len)
{
    Span s = { start, len };
    while (s.len && (*s.start == ' ' || *s.start == '\t')) { s.start++; s.len--; }
    while (s.len && strchr(" \t\r\n", s.start[s.len - 1])) s.len--;
    return s;
}

static int same_name(Span s, const char *name)
{
    return strlen(name) == s.len && strncasecmp(s.start, name, s.len) == 0;
}

/* The end of the line that starts at p, past its newline. */
static char *next_line(char *p)
{
    char *nl = strchr(p, '\n');
    return nl ? nl + 1 : p + strlen(p);
}

/*
 * Looks for the key in the section. On return *line is the start of the key's line (or NULL),
 * *value its trimmed value, and *insert the place where a new key of the section would go
 * (NULL when the section is missing).
 */
static void find_key(char *buf, const char *section, const char *key, char **line, Span *value, char **insert)
{
    int in_section = 0;
    char *p, *end;
    *line = NULL;
    *insert = NULL;
    for (p = buf; *p; p = end) {
        Span s;
        end = next_line(p);
        s = trim(p, (size_t)(end - p));
        if (s.len && s.start[0] == '[') {
            char *close = memchr(s.start, ']', s.len);
            if (in_section) return;
            in_section = close && same_name(trim(s.start + 1, (size_t)(close - s.start - 1)), section);
            if (in_section) *insert = end;
        } else if (in_section && s.len) {
            char *eq = memchr(s.start, '=', s.len);
            *insert = end;
            if (eq && s.start[0] != ';' && same_name(trim(s.start, (size_t)(eq - s.start)), key)) {
                *line = p;
                *value = trim(eq + 1, s.len - (size_t)(eq + 1 - s.start));
                return;
            }
        }
    }
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *path)
{
    size_t bytes;
    char *buf = read_file(path, &bytes), *line = NULL, *insert;
    Span value = { (char *)def, strlen(def) };
    int n;
    if (size <= 0) { free(buf); return 0; }
    if (buf) find_key(buf, section, key, &line, &value, &insert);
    n = value.len < (size_t)size - 1 ? (int)value.len : size - 1;
    memcpy(out, value.start, (size_t)n);
    out[n] = '\0';
    free(buf);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *text, const char *path)
{
    size_t bytes;
    char *buf = read_file(path, &bytes), *line = NULL, *insert, *name, *tail;
    Span value;
    FILE *f;
    if (!buf) buf = calloc(1, 1);
    find_key(buf, section, key, &line, &value, &insert);
    if (!text && !line) { free(buf); return 1; }
    name = unix_path(path);
    f = fopen(name, "wb");
    free(name);
    if (!f) { free(buf); return 0; }
    if (!text) {
        fwrite(buf, 1, (size_t)(line - buf), f);
        tail = next_line(line);
    } else if (line) {
        /* Only the key's own line is replaced; its line ending stays. */
        char *eol = line + strcspn(line, "\r\n");
        fwrite(buf, 1, (size_t)(line - buf), f);
        fprintf(f, "%s=%s", key, text);
        tail = eol;
    } else if (insert) {
        fwrite(buf, 1, (size_t)(insert - buf), f);
        if (insert > buf && insert[-1] != '\n') fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, text);
        tail = insert;
    } else {
        fwrite(buf, 1, bytes, f);
        if (bytes && buf[bytes - 1] != '\n') fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, text);
        tail = buf + bytes;
    }
    fputs(tail, f);
    fclose(f);
    free(buf);
    return 1;
}

int GetRunningObjectTable(int reserved, void **table)
{
    (void)reserved;
    *table = NULL;
    return E_FAIL;
}

int CreateBindCtx(int reserved, void **context)
{
    (void)reserved;
    *context = NULL;
    return E_FAIL;
}
