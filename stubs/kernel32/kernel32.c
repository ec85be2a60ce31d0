/*
 * Stand-in for Kernel32.dll's INI functions, GetPrivateProfileString and WritePrivateProfileString,
 * for non-Windows builds of PINChkT. Mono's dllmap in PINChkT.exe.config sends the Declare calls of
 * the .vb files here. The file name is used exactly as given, as the managed code uses it.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define KIND_OTHER 0
#define KIND_SECTION 1
#define KIND_KEY 2

/* One line of the file, with its line ending kept so a rewrite leaves it as it was. */
typedef struct {
    char *text;
    int kind;
    char *name;
    char *value;
} Line;

static char *trim(char *s)
{
    char *end;
    while (*s == ' ' || *s == '\t') s++;
    end = s + strlen(s);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n')) end--;
    *end = '\0';
    return s;
}

static void parse_line(Line *line)
{
    char *copy = strdup(line->text);
    char *s = trim(copy);
    char *mark;

    line->kind = KIND_OTHER;
    line->name = s;
    line->value = NULL;
    if (*s == '[' && (mark = strchr(s, ']')) != NULL) {
        *mark = '\0';
        line->kind = KIND_SECTION;
        line->name = trim(s + 1);
    } else if ((mark = strchr(s, '=')) != NULL) {
        *mark = '\0';
        line->kind = KIND_KEY;
        line->name = trim(s);
        line->value = trim(mark + 1);
    }
    line->name = strdup(line->name);
    if (line->value != NULL) line->value = strdup(line->value);
    free(copy);
}

/* Reads the file into lines; a missing file gives no lines. */
static Line *read_lines(const char *file, int *count)
{
    FILE *f = fopen(file, "rb");
    Line *lines = NULL;
    char *text = NULL;
    size_t size = 0;
    ssize_t got;

    *count = 0;
    if (f == NULL) return NULL;
    while ((got = getline(&text, &size, f)) != -1) {
        lines = realloc(lines, (*count + 1) * sizeof(Line));
        lines[*count].text = strdup(text);
        parse_line(&lines[*count]);
        (*count)++;
    }
    free(text);
    fclose(f);
    return lines;
}

static void free_lines(Line *lines, int count)
{
    int i;
    for (i = 0; i < count; i++) {
        free(lines[i].text);
        free(lines[i].name);
        free(lines[i].value);
    }
    free(lines);
}

/* Finds the section's header line and the key's line in it; -1 where missing. */
static void find_key(Line *lines, int count, const char *section, const char *key, int *sectionAt, int *keyAt)
{
    int i, inSection = 0;

    *sectionAt = -1;
    *keyAt = -1;
    for (i = 0; i < count; i++) {
        if (lines[i].kind == KIND_SECTION) {
            inSection = strcasecmp(lines[i].name, section) == 0;
            if (inSection && *sectionAt < 0) *sectionAt = i;
        } else if (inSection && lines[i].kind == KIND_KEY && strcasecmp(lines[i].name, key) == 0) {
            *keyAt = i;
            return;
        }
    }
}

int GetPrivateProfileString(const char *section, const char *key, const char *defaultValue,
                            char *buffer, int size, const char *file)
{
    int count, sectionAt, keyAt, length;
    Line *lines;
    const char *value = defaultValue != NULL ? defaultValue : "";

    if (size <= 0) return 0;
    lines = read_lines(file, &count);
    find_key(lines, count, section, key, &sectionAt, &keyAt);
    if (keyAt >= 0) value = lines[keyAt].value;
    length = strlen(value);
    if (length > size - 1) length = size - 1;
    memcpy(buffer, value, length);
    buffer[length] = '\0';
    free_lines(lines, count);
    return length;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    int count, sectionAt, keyAt, insertAt, i, open = 0;
    Line *lines = read_lines(file, &count);
    FILE *f;

    find_key(lines, count, section, key, &sectionAt, &keyAt);
    if (sectionAt >= 0 && keyAt < 0) {
        /* After the last line of the section that is not blank. */
        insertAt = sectionAt + 1;
        for (i = sectionAt + 1; i < count && lines[i].kind != KIND_SECTION; i++) {
            if (lines[i].kind != KIND_OTHER || lines[i].name[0] != '\0') insertAt = i + 1;
        }
    }
    f = fopen(file, "wb");
    if (f == NULL) {
        free_lines(lines, count);
        return 0;
    }
    /* open: the last line written has no line ending, so what is added after it starts one. */
    for (i = 0; i <= count; i++) {
        if (sectionAt >= 0 && keyAt < 0 && i == insertAt) fprintf(f, "%s%s=%s\r\n", open ? "\r\n" : "", key, value);
        if (i == count) break;
        if (i == keyAt) {
            fprintf(f, "%s=%s%s", key, value, lines[i].text + strcspn(lines[i].text, "\r\n"));
        } else {
            fputs(lines[i].text, f);
        }
        open = strchr(lines[i].text, '\n') == NULL;
    }
    if (sectionAt < 0) fprintf(f, "%s[%s]\r\n%s=%s\r\n", open ? "\r\n" : "", section, key, value);
    fclose(f);
    free_lines(lines, count);
    return 1;
}
