/*
 * Stand-in for the two Windows kernel32.dll profile functions that BINI declares
 * (GetPrivateProfileString, WritePrivateProfileString), for machines without Windows.
 * Mono reaches it through the dllmap in src/EllaNix.dll.config. Strings are 8-bit (UTF-8);
 * GetPrivateProfileString returns the number of characters copied, as Windows does.
 * Sections and keys match without regard to case; values are trimmed of blanks.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s) {
    char *e;
    while (*s && isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the whole file as an array of lines; returns the count, or -1 if it cannot be opened. */
static int read_lines(const char *file, char ***lines) {
    FILE *f = fopen(file, "r");
    char buf[4096];
    int n = 0, cap = 16;
    if (!f) return -1;
    *lines = malloc(cap * sizeof(char *));
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        if (n == cap) *lines = realloc(*lines, (cap *= 2) * sizeof(char *));
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void free_lines(char **lines, int n) {
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
}

/* Is this line "[section]"? */
static int is_section(const char *line, const char *section) {
    char tmp[4096], *t, *end;
    strncpy(tmp, line, sizeof tmp - 1);
    tmp[sizeof tmp - 1] = 0;
    t = trim(tmp);
    if (*t != '[' || !(end = strchr(t, ']'))) return 0;
    *end = 0;
    return section == NULL || strcasecmp(trim(t + 1), section) == 0;
}

/* If the line is "key=value" for this key, returns the value (in buf); otherwise NULL. */
static char *key_value(const char *line, const char *key, char *buf, size_t size) {
    char *eq;
    strncpy(buf, line, size - 1);
    buf[size - 1] = 0;
    if (!(eq = strchr(buf, '='))) return NULL;
    *eq = 0;
    if (strcasecmp(trim(buf), key) != 0) return NULL;
    return trim(eq + 1);
}

int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *ret, int size, const char *file) {
    char **lines, buf[4096];
    const char *found = def ? def : "";
    char *value = NULL;
    int n = read_lines(file, &lines), in = 0, len;
    if (size <= 0) return 0;
    for (int i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) { in = is_section(lines[i], app); continue; }
        if (in && (value = key_value(lines[i], key, buf, sizeof buf))) {
            size_t l = strlen(value);
            if (l >= 2 && (value[0] == '"' || value[0] == '\'') && value[l - 1] == value[0]) {
                value[l - 1] = 0;
                value++;
            }
            found = value;
            break;
        }
    }
    len = (int)strlen(found);
    if (len > size - 1) len = size - 1;
    while (len > 0 && (found[len] & 0xC0) == 0x80) len--;           /* cut on a character boundary */
    memcpy(ret, found, len);
    ret[len] = 0;
    if (n >= 0) free_lines(lines, n);
    /* As Windows does, the count is in characters: UTF-8 continuation bytes are not counted. */
    for (n = len; n > 0; n--) if ((ret[n - 1] & 0xC0) == 0x80) len--;
    return len;
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file) {
    char **lines = NULL, buf[4096];
    int n = read_lines(file, &lines), in = 0, sec = -1, last = -1, done = 0;
    FILE *f;
    if (!app) return 0;
    if (n < 0) n = 0;
    for (int i = 0; i < n && !done; i++) {
        if (is_section(lines[i], NULL)) {
            if (in) break;
            in = is_section(lines[i], app);
            if (in) sec = last = i;
            continue;
        }
        if (!in) continue;
        if (*trim(strcpy(buf, lines[i]))) last = i;
        if (key && key_value(lines[i], key, buf, sizeof buf)) {
            free(lines[i]);
            lines[i] = NULL;
            if (value) {
                lines[i] = malloc(strlen(key) + strlen(value) + 2);
                sprintf(lines[i], "%s=%s", key, value);
            }
            done = 1;
        }
    }
    if (!(f = fopen(file, "w"))) { if (lines) free_lines(lines, n); return 0; }
    for (int i = 0; i < n; i++) {
        if (!key && sec >= 0 && i >= sec && i <= last) continue;      /* key NULL: drop the section */
        if (lines[i]) fprintf(f, "%s\n", lines[i]);
        if (!done && key && value && i == last) fprintf(f, "%s=%s\n", key, value);
    }
    if (sec < 0 && key && value) fprintf(f, "[%s]\n%s=%s\n", app, key, value);
    fclose(f);
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
    return 1;
}
