/*
 * Stand-in for the Windows kernel32 call that PIProviderLowLevel makes on its INI file
 * (ModPIC.vb GetSetting_Renamed, declared also in ModGensft.vb): GetPrivateProfileString(A); the
 * other kernel32 Declares there are never called. Built as
 * libkernel32.so, the name under which Mono's DllImport finds "kernel32" beside the calling
 * assembly (on Windows the real kernel32 answers). Sections and keys match case-insensitively,
 * as on Windows; values are trimmed; a missing key gives the default.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = 0;
    return s;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *returned, int size, const char *fileName)
{
    char line[1024], *s, *eq;
    int inSection = 0;
    const char *value = def ? def : "";
    FILE *f = fopen(fileName, "r");
    if (f != NULL)
    {
        while (fgets(line, sizeof(line), f) != NULL)
        {
            s = trim(line);
            if (*s == '[')
            {
                char *end = strchr(s, ']');
                if (end != NULL)
                    *end = 0;
                inSection = strcasecmp(trim(s + 1), section) == 0;
            }
            else if (inSection && (eq = strchr(s, '=')) != NULL)
            {
                *eq = 0;
                if (strcasecmp(trim(s), key) == 0)
                {
                    value = trim(eq + 1);
                    break;
                }
            }
        }
    }
    if (size > 0)
    {
        strncpy(returned, value, size - 1);
        returned[size - 1] = 0;
    }
    if (f != NULL)
        fclose(f);
    return size > 0 ? (int)strlen(returned) : 0;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *returned, int size, const char *fileName)
{
    return GetPrivateProfileStringA(section, key, def, returned, size, fileName);
}
