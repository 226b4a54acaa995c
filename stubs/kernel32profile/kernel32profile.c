/*
 * Stand-in for the profile functions of Windows' kernel32.dll that DORLAFENIniFile reaches through
 * Declare: GetPrivateProfileStringA, WritePrivateProfileStringA and GetPrivateProfileIntA. It is
 * native code because what it replaces is a native DLL; App.config maps kernel32.dll to it for Mono.
 * Sections and keys match case-insensitively; backslashes in file names are read as "/".
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_LINES 1024
#define LINE_SIZE 4096

static char lines[MAX_LINES][LINE_SIZE];

static void unix_path(const char *file, char *path)
{
    snprintf(path, LINE_SIZE, "%s", file);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* Reads the file into lines[], without line ends; returns the count of lines. */
static int read_lines(const char *file)
{
    char path[LINE_SIZE];
    int count = 0;
    unix_path(file, path);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    while (count < MAX_LINES && fgets(lines[count], LINE_SIZE, f))
        lines[count][strcspn(lines[count], "\r\n")] = '\0', count++;
    fclose(f);
    return count;
}

/* Is this line "[section]"? */
static int is_section(char *line, const char *section)
{
    char copy[LINE_SIZE];
    snprintf(copy, LINE_SIZE, "%s", line);
    char *s = trim(copy);
    if (*s != '[') return 0;
    char *close = strchr(s, ']');
    if (!close) return 0;
    *close = '\0';
    return section == NULL || strcasecmp(trim(s + 1), section) == 0;
}

/* If this line is "key=value", returns the value; otherwise NULL. */
static char *key_value(char *line, const char *key, char *copy)
{
    snprintf(copy, LINE_SIZE, "%s", line);
    char *equal = strchr(copy, '=');
    if (!equal) return NULL;
    *equal = '\0';
    if (strcasecmp(trim(copy), key) != 0) return NULL;
    return trim(equal + 1);
}

/* Finds the value of key in section; NULL when either is missing. */
static const char *find_value(const char *section, const char *key, const char *file, char *copy)
{
    int count = read_lines(file), inside = 0;
    for (int i = 0; i < count; i++) {
        if (is_section(lines[i], NULL)) inside = is_section(lines[i], section);
        else if (inside) {
            char *value = key_value(lines[i], key, copy);
            if (value) return value;
        }
    }
    return NULL;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char copy[LINE_SIZE];
    const char *value = find_value(section, key, file, copy);
    if (!value) value = def ? def : "";
    if (size <= 0) return 0;
    int length = (int)strlen(value);
    if (length > size - 1) length = size - 1;
    memcpy(buffer, value, length);
    buffer[length] = '\0';
    return length;
}

/* As Windows documents it: a value with no leading number, or below zero, reads as 0. */
int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char copy[LINE_SIZE], *end;
    const char *value = find_value(section, key, file, copy);
    if (!value) return def;
    long number = strtol(value, &end, 10);
    return end == value || number < 0 ? 0 : (int)number;
}

/* Sets key=value in section, creating the file, section and key as needed; a null value removes
   the key. With section, key and value all null it only flushes, and every write is already on disk. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[LINE_SIZE], copy[LINE_SIZE];
    if (section == NULL && key == NULL && value == NULL) return 1;
    if (section == NULL || key == NULL) return 0;
    int count = read_lines(file), inside = 0, found = 0, done = 0;
    unix_path(file, path);
    FILE *f = fopen(path, "w");
    if (!f) return 0;
    for (int i = 0; i <= count; i++) {
        int header = i < count && is_section(lines[i], NULL);
        /* The section ends at the next header or at the end of the file: add the key there. */
        if (inside && (header || i == count) && !done && value) {
            fprintf(f, "%s=%s\n", key, value);
            done = 1;
        }
        if (i == count) break;
        if (header) inside = is_section(lines[i], section), found |= inside;
        else if (inside && key_value(lines[i], key, copy)) {
            if (value && !done) fprintf(f, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fprintf(f, "%s\n", lines[i]);
    }
    if (!found && value) fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    fclose(f);
    return 1;
}
