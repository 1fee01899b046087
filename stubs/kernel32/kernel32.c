/*
 * Stand-in for the two profile (INI) functions of the Windows kernel32.dll that AutoSender
 * calls through its unchanged Declare lines: GetPrivateProfileString and GetPrivateProfileInt.
 * Mono has no kernel32; AutoSender.exe.config maps "kernel32" to this libkernel32.so.
 * Strings arrive as UTF-8 and the file's bytes are read as they are. Section and key names
 * match without regard to case, values are trimmed, "\" in the path is read as "/", and a
 * missing file, section or key gives the default.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Copies the value of key in section into out (size bytes); returns 1 when found. */
static int find_value(const char *section, const char *key, const char *path, char *out, size_t size)
{
    char file[4096], line[4096];
    int in_section = 0, found = 0;
    size_t i;
    FILE *fp;

    strncpy(file, path, sizeof(file) - 1);
    file[sizeof(file) - 1] = '\0';
    for (i = 0; file[i]; i++)
        if (file[i] == '\\')
            file[i] = '/';
    fp = fopen(file, "rb");
    if (!fp)
        return 0;
    while (!found && fgets(line, sizeof(line), fp)) {
        char *text = trim(line), *eq;
        if (*text == '[') {
            char *close = strchr(text, ']');
            if (close)
                *close = '\0';
            in_section = strcasecmp(trim(text + 1), section) == 0;
        } else if (in_section && (eq = strchr(text, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(text), key) == 0) {
                strncpy(out, trim(eq + 1), size - 1);
                out[size - 1] = '\0';
                found = 1;
            }
        }
    }
    fclose(fp);
    return found;
}

unsigned int GetPrivateProfileString(const char *section, const char *key, const char *def,
                                     char *ret, unsigned int size, const char *path)
{
    char value[4096];
    size_t len;

    if (size == 0)
        return 0;
    if (!find_value(section, key, path, value, sizeof(value)))
        snprintf(value, sizeof(value), "%s", def ? def : "");
    len = strlen(value);
    if (len > size - 1) {
        len = size - 1;
        /* step back over UTF-8 continuation bytes so no character is cut */
        while (len > 0 && ((unsigned char)value[len] & 0xC0) == 0x80)
            len--;
    }
    memcpy(ret, value, len);
    ret[len] = '\0';
    return (unsigned int)len;
}

unsigned int GetPrivateProfileInt(const char *section, const char *key, int def, const char *path)
{
    char value[4096];
    long n;

    if (!find_value(section, key, path, value, sizeof(value)))
        return (unsigned int)def;
    n = strtol(value, NULL, 10);
    return n < 0 ? 0 : (unsigned int)n;
}
