/*
 * Stand-in for the three Windows kernel32 functions that ADIPbk99.vb declares and calls:
 * GetTickCount64, GetPrivateProfileStringA and WritePrivateProfileStringA. Mono loads it as
 * libkernel32.so from the folder of the program that loads the module.
 *
 * INI files as Windows handles them: sections and keys match case-insensitively, a missing key
 * gives the default, a write replaces or adds one key (and creates the file). File names take
 * backslashes as separators, match each part case-insensitively, and are relative to the current
 * folder.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

uint64_t GetTickCount64(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint64_t)ts.tv_sec * 1000 + ts.tv_nsec / 1000000;
}

/* Turns a Windows file name into an existing path where one matches each part without regard to
 * case; parts that match nothing are kept as given. The caller frees the result. */
static char *resolve_path(const char *name)
{
    char *copy = strdup(name), *out = malloc(strlen(name) + 3), *part, *rest = NULL;
    for (char *c = copy; *c; c++)
        if (*c == '\\') *c = '/';
    strcpy(out, copy[0] == '/' ? "" : ".");
    for (part = strtok_r(copy, "/", &rest); part; part = strtok_r(NULL, "/", &rest)) {
        DIR *dir = opendir(*out ? out : "/");
        struct dirent *entry;
        const char *found = part;
        while (dir && (entry = readdir(dir)) != NULL)
            if (strcasecmp(entry->d_name, part) == 0) {
                found = entry->d_name;
                if (strcmp(entry->d_name, part) == 0) break;
            }
        strcat(out, "/");
        strcat(out, found);
        if (dir) closedir(dir);
    }
    free(copy);
    return out;
}

static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    long size;
    char *text;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    text = malloc(size + 1);
    text[fread(text, 1, size, f)] = 0;
    fclose(f);
    return text;
}

/* Copies the line at p without its line end and surrounding blanks into buf. */
static const char *next_line(const char *p, char *buf, size_t size)
{
    const char *end = p + strcspn(p, "\r\n"), *start = p;
    size_t n;
    while (start < end && isspace((unsigned char)*start)) start++;
    n = end - start;
    while (n && isspace((unsigned char)start[n - 1])) n--;
    if (n >= size) n = size - 1;
    memcpy(buf, start, n);
    buf[n] = 0;
    if (*end == '\r') end++;
    if (*end == '\n') end++;
    return end;
}

static int is_section(const char *line, const char *section)
{
    size_t n = strlen(line);
    return line[0] == '[' && n >= 2 && line[n - 1] == ']' && n - 2 == strlen(section)
        && strncasecmp(line + 1, section, n - 2) == 0;
}

/* The key's part of a "key=value" line, trimmed, or -1 when the line holds no "=". */
static int key_length(const char *line)
{
    const char *eq = strchr(line, '=');
    int n;
    if (!eq) return -1;
    n = eq - line;
    while (n && isspace((unsigned char)line[n - 1])) n--;
    return n;
}

static int is_key(const char *line, const char *key)
{
    int n = key_length(line);
    return n >= 0 && (size_t)n == strlen(key) && strncasecmp(line, key, n) == 0;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *deflt,
                                      char *returned, unsigned int size, const char *file)
{
    char *path, *text, line[4096];
    const char *p, *value = deflt ? deflt : "";
    int in_section = 0, found = 0;
    size_t n;
    if (!returned || size == 0) return 0;
    path = resolve_path(file);
    text = read_file(path);
    free(path);
    for (p = text; section && key && p && *p && !found;) {
        p = next_line(p, line, sizeof line);
        if (line[0] == '[') in_section = is_section(line, section);
        else if (in_section && is_key(line, key)) {
            found = 1;
            value = strchr(line, '=') + 1;
            while (isspace((unsigned char)*value)) value++;
        }
    }
    n = strlen(value);
    if (n > size - 1) n = size - 1;
    memmove(returned, value, n);
    returned[n] = 0;
    free(text);
    return (unsigned int)n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *path, *text, line[4096];
    const char *p, *line_start, *insert_at = NULL, *replace_end = NULL;
    int in_section = 0, found_section = 0;
    FILE *f;
    if (!section || !key || !value) return 0;
    path = resolve_path(file);
    text = read_file(path);
    if (!text) text = strdup("");
    for (p = text; *p && !replace_end;) {
        line_start = p;
        p = next_line(p, line, sizeof line);
        if (line[0] == '[') {
            in_section = is_section(line, section);
            found_section |= in_section;
            if (in_section) insert_at = p;
        } else if (in_section && is_key(line, key)) {
            insert_at = line_start;
            replace_end = p;
        } else if (in_section && line[0]) {
            insert_at = p;
        }
    }
    f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (!found_section) {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n') fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    } else {
        fwrite(text, 1, insert_at - text, f);
        if (insert_at > text && insert_at[-1] != '\n') fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(replace_end ? replace_end : insert_at, f);
    }
    fclose(f);
    free(text);
    return 1;
}
