/* Stand-in for Windows' kernel32, of which Module1.vb calls only GetPrivateProfileString: it reads one value of an
   INI file. Mono loads it as libkernel32.so from the program's folder and passes the strings as UTF-8. */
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

/* Copies the value of lpKeyName in section [lpAppName] of the file, else lpDefault, into lpReturnedString, at most
   nSize-1 characters and a closing NUL; returns the number of characters copied. */
int GetPrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                            char *lpReturnedString, int nSize, const char *lpFileName)
{
    char path[4096], line[4096], *name, *end;
    const char *value = lpDefault;
    int inSection = 0, length;
    FILE *file;

    snprintf(path, sizeof path, "%s", lpFileName);
    for (name = path; *name; name++)
        if (*name == '\\')
            *name = '/';
    file = fopen(path, "r");
    while (file && value == lpDefault && fgets(line, sizeof line, file)) {
        name = trim(line);
        if (*name == '[' && (end = strchr(name, ']')) != NULL) {
            *end = '\0';
            inSection = strcasecmp(trim(name + 1), lpAppName) == 0;
        } else if (inSection && (end = strchr(name, '=')) != NULL) {
            *end = '\0';
            if (strcasecmp(trim(name), lpKeyName) == 0)
                value = trim(end + 1);
        }
    }
    if (file)
        fclose(file);
    if (nSize <= 0)
        return 0;
    length = (int)strlen(value);
    if (length > nSize - 1)
        length = nSize - 1;
    memcpy(lpReturnedString, value, length);
    lpReturnedString[length] = '\0';
    return length;
}
