/*
 * Stand-in for the one KERNEL32.DLL function UENCRPT declares: WritePrivateProfileString.
 * Windows' kernel32 can't be had under Mono; Mono looks KERNEL32.DLL up in the process itself,
 * so this library is loaded with LD_PRELOAD. It sets key=value in [section] of the file, making
 * the file, the section or the key when missing, keeping every other line; CRLF line ends,
 * text in Shift_JIS (CP932, as the ANSI call writes on a Japanese Windows), '\' read as '/'.
 */
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *to_cp932(const char *s)
{
    size_t inlen = strlen(s), outlen = inlen * 2 + 1;
    char *out = calloc(outlen, 1), *in = (char *)s, *o = out;
    iconv_t cd = iconv_open("CP932", "UTF-8");
    if (cd == (iconv_t)-1 || iconv(cd, &in, &inlen, &o, &outlen) == (size_t)-1)
        strcpy(out, s);
    if (cd != (iconv_t)-1)
        iconv_close(cd);
    return out;
}

/* "name" matches a line "name=..." with the name case-insensitive and spaces around it ignored */
static int is_key(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    size_t n = strlen(key);
    if (!eq)
        return 0;
    while (*line == ' ' || *line == '\t')
        line++;
    while (eq > line && (eq[-1] == ' ' || eq[-1] == '\t'))
        eq--;
    return (size_t)(eq - line) == n && strncasecmp(line, key, n) == 0;
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file)
{
    char *path = strdup(file), *p, *data = NULL, *section, *entry, *k, *v;
    size_t len = 0;
    FILE *f;
    int found_sec = 0, done = 0;
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    f = fopen(path, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        len = ftell(f);
        fseek(f, 0, SEEK_SET);
        data = malloc(len + 1);
        len = fread(data, 1, len, f);
        fclose(f);
    } else {
        data = malloc(1);
    }
    data[len] = '\0';
    k = to_cp932(key);
    v = to_cp932(value);
    section = malloc(strlen(app) + 3);
    sprintf(section, "[%s]", app);
    entry = malloc(strlen(k) + strlen(v) + 4);
    sprintf(entry, "%s=%s\r\n", k, v);

    f = fopen(path, "wb");
    if (!f)
        return 0;
    for (char *line = data; *line;) {
        char *end = strchr(line, '\n');
        char *next = end ? end + 1 : line + strlen(line);
        if (end)
            *end = '\0';
        if (end > line && end[-1] == '\r')
            end[-1] = '\0';
        if (line[0] == '[' && found_sec) {
            /* the section ends here without the key: add it before the next section */
            fprintf(f, "%s%s\r\n%s", entry, line, next);
            done = 1;
            break;
        }
        if (line[0] == '[')
            found_sec = strncasecmp(line, section, strlen(section)) == 0;
        if (line[0] != '[' && found_sec && is_key(line, k)) {
            fprintf(f, "%s%s", entry, next);
            done = 1;
            break;
        }
        fprintf(f, "%s\r\n", line);
        line = next;
    }
    if (!done) {
        if (!found_sec)
            fprintf(f, "%s\r\n", section);
        fputs(entry, f);
    }
    fclose(f);
    free(path); free(data); free(k); free(v); free(section); free(entry);
    return 1;
}
