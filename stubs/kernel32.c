/* Stand-in for kernel32's GetPrivateProfileStringA, the one INI call that the job makes, for
   machines without Windows. Section and key match whatever their case; the value is trimmed
   and copied into the caller's buffer (cut at size - 1, NUL-ended); the count of characters
   copied is returned. The default is copied when the file, the section or the key is absent. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static unsigned int copy_out(const char *value, char *buffer, unsigned int size)
{
    size_t n = value ? strlen(value) : 0;
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    if (n) memcpy(buffer, value, n);
    buffer[n] = '\0';
    return (unsigned int)n;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *buffer, unsigned int size, const char *file)
{
    char line[4096];
    int in_section = 0;
    FILE *f = fopen(file, "r");
    if (!f) return copy_out(def, buffer, size);
    while (fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq;
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close) *close = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) {
                fclose(f);
                return copy_out(trim(eq + 1), buffer, size);
            }
        }
    }
    fclose(f);
    return copy_out(def, buffer, size);
}
