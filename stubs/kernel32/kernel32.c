/*
 * Stand-in for the two KERNEL32.DLL private-profile functions that cs_IniFileHandler calls
 * (GetPrivateProfileStringA, WritePrivateProfileStringA), which do not exist under Mono.
 * src/App.config maps them here with a Mono dllmap. Section and key names match without regard
 * to case; spaces around names and values are ignored, as in an INI file.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the whole file; NULL when it cannot be read. */
static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    long n;
    char *text;

    if (f == NULL)
        return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(n + 1);
    if (text != NULL) {
        n = (long)fread(text, 1, n, f);
        text[n] = '\0';
    }
    fclose(f);
    return text;
}

/* Cuts the spaces from both ends of the part [*start, *end). */
static void trim(const char **start, const char **end)
{
    while (*start < *end && isspace((unsigned char)**start))
        (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1]))
        (*end)--;
}

static int same_name(const char *start, const char *end, const char *name)
{
    return (size_t)(end - start) == strlen(name) && strncasecmp(start, name, end - start) == 0;
}

/*
 * Finds key in section. On a hit, *line and *line_end bound the key's line and *value and
 * *value_end its trimmed value. *insert is where a new key of the section goes (after its last
 * line), or NULL when the section is missing. Returns 1 when the key was found.
 */
static int find_key(const char *text, const char *section, const char *key,
                    const char **line, const char **line_end,
                    const char **value, const char **value_end, const char **insert)
{
    const char *p = text;
    int in_section = 0;

    *insert = NULL;
    while (*p != '\0') {
        const char *start = p;
        const char *end = strchr(p, '\n');
        const char *next = end != NULL ? end + 1 : p + strlen(p);
        const char *s, *e, *eq;

        if (end == NULL)
            end = next;
        s = start;
        e = end;
        trim(&s, &e);
        if (s < e && *s == '[') {
            const char *close = memchr(s, ']', e - s);
            const char *n1 = s + 1;
            const char *n2 = close != NULL ? close : e;
            trim(&n1, &n2);
            in_section = same_name(n1, n2, section);
            if (in_section)
                *insert = next;
        } else if (in_section) {
            if (s < e)
                *insert = next;
            eq = memchr(s, '=', e - s);
            if (eq != NULL) {
                const char *k2 = eq;
                const char *v1 = eq + 1;
                const char *v2 = e;
                trim(&s, &k2);
                if (same_name(s, k2, key)) {
                    trim(&v1, &v2);
                    *line = start;
                    *line_end = next;
                    *value = v1;
                    *value_end = v2;
                    return 1;
                }
            }
        }
        p = next;
    }
    return 0;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char *text = read_file(file);
    const char *line, *line_end, *value, *value_end, *insert;
    size_t n;

    if (size <= 0)
        return 0;
    if (text != NULL && find_key(text, app, key, &line, &line_end, &value, &value_end, &insert)) {
        n = value_end - value;
    } else {
        value = def != NULL ? def : "";
        n = strlen(value);
    }
    if (n > (size_t)size - 1)
        n = size - 1;
    memcpy(ret, value, n);
    ret[n] = '\0';
    free(text);
    return (int)n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char *text = read_file(file);
    const char *line, *line_end, *value, *value_end, *insert;
    const char *all = text != NULL ? text : "";
    FILE *f;

    if (find_key(all, app, key, &line, &line_end, &value, &value_end, &insert)) {
        insert = line_end;
    } else {
        line = line_end = insert != NULL ? insert : all + strlen(all);
    }
    f = fopen(file, "wb");
    if (f == NULL) {
        free(text);
        return 0;
    }
    fwrite(all, 1, line - all, f);
    if (line > all && line[-1] != '\n')
        fputs("\r\n", f);
    if (insert == NULL)
        fprintf(f, "[%s]\r\n", app);
    fprintf(f, "%s=%s\r\n", key, str);
    fputs(line_end, f);
    fclose(f);
    free(text);
    return 1;
}
