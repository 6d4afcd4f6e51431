/* Stand-in for the two INI calls of the Windows DLL kernel32 that File_IO declares, built into
 * libkernel32.so beside PrireVan.exe. Mono hands the Declare's strings over as UTF-8 buffers; the
 * file name keeps the program's backslash, read here as a folder separator as Windows does.
 * Sections and keys match without regard to case; a key written again replaces its value. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *load(const char *name, char *path)
{
    FILE *f;
    long n = 0;
    char *text;
    strcpy(path, name);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "rb");
    if (f) { fseek(f, 0, SEEK_END); n = ftell(f); rewind(f); }
    text = calloc(n + 2, 1);
    if (f) { n = fread(text, 1, n, f); fclose(f); }
    if (n > 0 && text[n - 1] != '\n') text[n] = '\n';
    return text;
}

/* Finds the section's header line; returns the start of the line after it, or NULL. */
static char *section(char *text, const char *app)
{
    size_t n = strlen(app);
    for (char *l = text; *l; l = strchr(l, '\n') + 1)
        if (l[0] == '[' && !strncasecmp(l + 1, app, n) && l[n + 1] == ']')
            return strchr(l, '\n') + 1;
    return NULL;
}

/* Within a section, finds the key's line; *end is set to where the section ends. */
static char *entry(char *s, const char *key, char **end)
{
    size_t n = strlen(key);
    for (; *s && *s != '['; s = strchr(s, '\n') + 1)
        if (!strncasecmp(s, key, n) && s[n] == '=')
            return s;
    *end = s;
    return NULL;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    char path[4096], *end, *text = load(file, path), *s = section(text, app);
    const char *value = def ? def : "";
    size_t n = strlen(value);
    char *l = s ? entry(s, key, &end) : NULL;
    if (l) { value = l + strlen(key) + 1; n = strcspn(value, "\r\n"); }
    if (n > (size_t)size - 1) n = size - 1;
    memcpy(ret, value, n);
    ret[n] = 0;
    free(text);
    return (int)n;
}

long WritePrivateProfileStringW(const char *app, const char *key, const char *value, const char *file)
{
    char path[4096], *end = NULL, *text = load(file, path), *s = section(text, app), *l = NULL;
    FILE *f = fopen(path, "wb");
    if (!f) { free(text); return 0; }
    if (s) l = entry(s, key, &end);
    if (l) {
        fwrite(text, 1, l - text, f);
        fprintf(f, "%s=%s\n", key, value);
        fputs(strchr(l, '\n') + 1, f);
    } else if (s) {
        fwrite(text, 1, end - text, f);
        fprintf(f, "%s=%s\n", key, value);
        fputs(end, f);
    } else {
        fprintf(f, "%s[%s]\n%s=%s\n", text, app, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}
