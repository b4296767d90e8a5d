/* Stand-in for KERNEL32's profile calls, which Mono does not have: reads and writes a key of a
 * section in an ini file. "\" in a path counts as a separator, as on Windows. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static void unixPath(const char *in, char *out, size_t size) {
    snprintf(out, size, "%s", in);
    for (char *p = out; *p; p++) if (*p == '\\') *p = '/';
}

static char *trim(char *s) {
    while (isspace((unsigned char)*s)) s++;
    char *end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* Whether the line opens the section; in that case *inSection becomes whether it is the one named. */
static int isSection(char *line, const char *app, int *inSection) {
    char *s = trim(line);
    char *close = strchr(s, ']');
    if (*s != '[' || !close) return 0;
    *close = '\0';
    *inSection = strcasecmp(trim(s + 1), app) == 0;
    return 1;
}

/* The value when the line holds the key, else NULL. */
static char *keyValue(char *line, const char *key) {
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = '\0';
    return strcasecmp(trim(line), key) == 0 ? trim(eq + 1) : NULL;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def, char *buf, int size, const char *file) {
    char path[4096], line[4096];
    const char *found = def ? def : "";
    int inSection = 0;
    unixPath(file, path, sizeof path);
    FILE *f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        char *value;
        if (!isSection(line, app, &inSection) && inSection && (value = keyValue(line, key))) {
            found = value;
            break;
        }
    }
    if (size > 0) snprintf(buf, size, "%s", found);
    if (f) fclose(f);
    return size > 0 ? (int)strlen(buf) : 0;
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file) {
    char path[4096], line[4096], copy[4096], *text = NULL;
    size_t length = 0;
    int inSection = 0, written = 0;
    unixPath(file, path, sizeof path);
    FILE *in = fopen(path, "r");
    FILE *out = open_memstream(&text, &length);
    while (in && fgets(line, sizeof line, in)) {
        strcpy(copy, line);
        int wasIn = inSection;
        if (isSection(copy, app, &inSection)) {
            if (wasIn && !written) written = fprintf(out, "%s=%s\n", key, value);
        } else if (inSection && !written && keyValue(copy, key)) {
            written = fprintf(out, "%s=%s\n", key, value);
            continue;
        }
        fprintf(out, strchr(line, '\n') ? "%s" : "%s\n", line);
    }
    if (in) fclose(in);
    if (!written && inSection) fprintf(out, "%s=%s\n", key, value);
    else if (!written) fprintf(out, "[%s]\n%s=%s\n", app, key, value);
    fclose(out);
    FILE *f = fopen(path, "w");
    int ok = f && fputs(text, f) >= 0;
    if (f) ok = fclose(f) == 0 && ok;
    free(text);
    return ok;
}
