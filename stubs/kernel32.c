/* Stand-in for KERNEL32.DLL's GetPrivateProfileString and WritePrivateProfileString: they read and
   write the ini file for real. IxvoLio.exe.config maps KERNEL32.DLL onto this library. Strings
   arrive as UTF-8, and a '\' in the file name is read as '/'. Sections and keys match without
   regard to case. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *name)
{
    char *path = strdup(name), *p;

    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    return path;
}

/* The whole file as one string, or an empty one when it is missing. */
static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *text;
    long size = 0;

    if (f) {
        fseek(f, 0, SEEK_END);
        size = ftell(f);
        fseek(f, 0, SEEK_SET);
    }
    text = calloc(size + 1, 1);
    if (f) {
        size = fread(text, 1, size, f);
        fclose(f);
    }
    text[size] = '\0';
    return text;
}

static char *trim(char *s, char *end)
{
    while (s < end && isspace((unsigned char)*s))
        s++;
    while (end > s && isspace((unsigned char)end[-1]))
        end--;
    *end = '\0';
    return s;
}

/* A copy of the line, trimmed: its section name when it is a header, else NULL. */
static char *section_of(const char *line, char *copy)
{
    char *t = trim(strcpy(copy, line), copy + strlen(line)), *close;

    if (*t != '[' || !(close = strchr(t, ']')))
        return NULL;
    return trim(t + 1, close);
}

/* Where the value starts when the line sets key, else NULL. */
static char *value_of(const char *line, char *copy, const char *key)
{
    char *eq;

    strcpy(copy, line);
    if (!(eq = strchr(copy, '=')) || strcasecmp(trim(copy, eq), key) != 0)
        return NULL;
    return trim(eq + 1, eq + 1 + strlen(eq + 1));
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *copy = malloc(strlen(text) + 1);
    char *line, *next, *name, *value;
    const char *found = def ? def : "";
    int inside = 0, n;

    for (line = text; line; line = next) {
        if ((next = strchr(line, '\n')))
            *next++ = '\0';
        if ((name = section_of(line, copy)))
            inside = strcasecmp(name, section) == 0;
        else if (inside && (value = value_of(line, copy, key))) {
            found = value;
            break;
        }
    }
    n = (int)strlen(found);
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, found, n);
    buffer[n] = '\0';
    free(copy);
    free(text);
    free(path);
    return n;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *copy = malloc(strlen(text) + 1);
    char *line, *next, *name;
    int inside = 0, done = 0;
    FILE *f = fopen(path, "wb");

    if (!f) {
        free(copy);
        free(text);
        free(path);
        return 0;
    }
    for (line = text; line && *line; line = next) {
        if ((next = strchr(line, '\n')))
            *next++ = '\0';
        if ((name = section_of(line, copy))) {
            if (inside && !done) {
                fprintf(f, "%s=%s\n", key, value);
                done = 1;
            }
            inside = strcasecmp(name, section) == 0;
        } else if (inside && !done && value_of(line, copy, key)) {
            fprintf(f, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fprintf(f, "%s\n", line);
    }
    if (!done) {
        if (!inside)
            fprintf(f, "[%s]\n", section);
        fprintf(f, "%s=%s\n", key, value);
    }
    fclose(f);
    free(copy);
    free(text);
    free(path);
    return 1;
}
