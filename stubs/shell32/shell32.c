/* Stand-in for shell32.dll's SHSetLocalizedName (mapped with <dllmap> in the program's .config):
 * writes the shell's localized-name entry, desktop.ini, as Windows would: for a file, in its folder,
 * [LocalizedFileNames] <name>=@<dll>,-<id>; for a folder, in it, [.ShellClassInfo]
 * LocalizedResourceName=@<dll>,-<id>. A path may be given with \ (mapped to /). Strings arrive as UTF-8
 * (Mono's marshalling of VB's Declare). */
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>

int SHSetLocalizedName(const char *path, const char *dll, int id)
{
    char ini[4096], entry[8192], folder[4096];
    const char *name;
    struct stat st;
    FILE *f;
    char *c;
    if (path == NULL || dll == NULL)
        return 0x80070002; /* file not found */
    snprintf(folder, sizeof folder, "%s", path);
    for (c = folder; *c; c++)
        if (*c == '\\') *c = '/'; /* a Windows path */
    if (stat(folder, &st) != 0)
        return 0x80070002;
    if (S_ISDIR(st.st_mode)) {
        snprintf(ini, sizeof ini, "%s/desktop.ini", folder);
        snprintf(entry, sizeof entry, "[.ShellClassInfo]\r\nLocalizedResourceName=@%s,-%d\r\n", dll, id);
    } else {
        char *slash = strrchr(folder, '/');
        name = slash ? slash + 1 : folder;
        snprintf(entry, sizeof entry, "[LocalizedFileNames]\r\n%s=@%s,-%d\r\n", name, dll, id);
        if (slash) { *slash = 0; snprintf(ini, sizeof ini, "%s/desktop.ini", folder); }
        else snprintf(ini, sizeof ini, "desktop.ini");
    }
    f = fopen(ini, "w");
    if (f == NULL)
        return 0x80070005; /* access denied */
    fputs(entry, f);
    fclose(f);
    return 0;
}
