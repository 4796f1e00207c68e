/* Stand-in for kernel32's GetPrivateProfileString, which Mono has no entry for off Windows.
 * It reads the INI file itself: sections and keys match case-insensitively, a backslash in the
 * path is read as /, at most size characters including the terminator are copied, and the count
 * copied is returned. A missing file, section or key gives the default. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *text)
{
    char *end;

    while (isspace((unsigned char)*text))
        text++;
    end = text + strlen(text);
    while (end > text && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return text;
}

int GetPrivateProfileString(const char *section, const char *key, const char *fallback,
                            char *result, int size, const char *file)
{
    char path[4096], line[4096], *text, *mark;
    const char *value = fallback ? fallback : "";
    int in_section = 0, count = 0;
    FILE *stream;

    snprintf(path, sizeof path, "%s", file ? file : "");
    for (mark = path; *mark; mark++)
        if (*mark == '\\')
            *mark = '/';

    stream = fopen(path, "r");
    while (stream && fgets(line, sizeof line, stream)) {
        text = trim(line);
        if (*text == '[' && (mark = strchr(text, ']')) != NULL) {
            *mark = '\0';
            in_section = strcasecmp(trim(text + 1), section) == 0;
        } else if (in_section && (mark = strchr(text, '=')) != NULL) {
            *mark = '\0';
            if (strcasecmp(trim(text), key) == 0) {
                value = trim(mark + 1);
                break;
            }
        }
    }

    if (size > 0) {
        count = (int)strlen(value);
        if (count > size - 1)
            count = size - 1;
        memcpy(result, value, count);
        result[count] = '\0';
    }
    if (stream)
        fclose(stream);
    return count;
}
