/*
 * Stand-in for Windows' kernel32 on Linux. Mono binds Form1's Declare of GetPrivateProfileString
 * to this libkernel32.so, built beside the exe. Only that call is here: it reads the INI file,
 * finds [app] and key without regard to case, blanks around names and values dropped, and copies
 * the value, or lpDefault when there is none, into the buffer: at most nSize - 1 chars and a NUL.
 * It returns the number of chars copied.
 */
#include <ctype.h>
#include <stdio.h>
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

int GetPrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                            char *lpReturnedString, int nSize, const char *lpFileName)
{
    char line[4096], *name, *end;
    const char *value = lpDefault ? lpDefault : "";
    int inSection = 0, n = 0;
    FILE *f = fopen(lpFileName, "r");

    while (f && fgets(line, sizeof line, f)) {
        name = trim(line);
        if (*name == '[') {
            if ((end = strchr(name, ']')) != NULL)
                *end = '\0';
            inSection = strcasecmp(trim(name + 1), lpAppName) == 0;
        } else if (inSection && (end = strchr(name, '=')) != NULL) {
            *end = '\0';
            if (strcasecmp(trim(name), lpKeyName) == 0) {
                value = trim(end + 1);
                break;
            }
        }
    }
    if (nSize > 0) {
        n = (int)strlen(value);
        if (n > nSize - 1)
            n = nSize - 1;
        memcpy(lpReturnedString, value, n);
        lpReturnedString[n] = '\0';
    }
    if (f)
        fclose(f);
    return n;
}
