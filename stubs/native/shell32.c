/*
 * Stand-in for the folder calls of Windows' shell32.dll, which does not exist here:
 * SHGetFolderPath (Ansi form: UTF-8 text under Mono on Linux) and SHGetKnownFolderPath (UTF-16 text,
 * allocated for the caller). Each folder the code asks for is this machine's folder, set by an
 * environment variable with a plain default:
 *   CSIDL_COMMON_DOCUMENTS (0x2E)        OLMON_COMMON_DOCUMENTS   default $HOME/Documents
 *   CSIDL_COMMON_DESKTOPDIRECTORY (0x19) OLMON_COMMON_DESKTOP     default $HOME/Desktop
 *   FOLDERID_Downloads                   OLMON_DOWNLOADS          default $HOME/Downloads
 * Any other folder is refused with E_INVALIDARG and an empty path, as Windows does for an unknown one.
 * Mono finds it as libshell32.so beside the program; Directory.Build.targets builds and copies it.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>

#define MAX_PATH 260
#define E_INVALIDARG ((int)0x80070057)

static const unsigned char FOLDERID_Downloads[16] = {
    0x90, 0xE2, 0x4D, 0x37, 0x3F, 0x12, 0x65, 0x45, 0x91, 0x64, 0x39, 0xC4, 0x92, 0x5E, 0x46, 0x7B };

/* The folder from its setting, or from the home folder with the default name; NULL when unknown. */
static char *folder(const char *setting, const char *under_home)
{
    const char *v = getenv(setting), *home = getenv("HOME");
    char *p;
    if (v && *v) return strdup(v);
    if (!home || !*home) home = "/tmp";
    p = malloc(strlen(home) + strlen(under_home) + 2);
    sprintf(p, "%s/%s", home, under_home);
    return p;
}

int SHGetFolderPath(void *hwnd, int csidl, void *token, uint32_t flags, char *path)
{
    char *f = NULL;
    (void)hwnd; (void)token; (void)flags;
    switch (csidl & 0xFF) {
    case 0x2E: f = folder("OLMON_COMMON_DOCUMENTS", "Documents"); break;
    case 0x19: f = folder("OLMON_COMMON_DESKTOP", "Desktop"); break;
    }
    if (path) path[0] = 0;
    if (!f || strlen(f) >= MAX_PATH) { free(f); return E_INVALIDARG; }
    if (path) strcpy(path, f);
    free(f);
    return 0;
}

int SHGetKnownFolderPath(const unsigned char *id, uint32_t flags, void *token, uint16_t **path)
{
    char *f = NULL;
    size_t i, n;
    (void)flags; (void)token;
    if (!path) return E_INVALIDARG;
    *path = NULL;
    if (id && memcmp(id, FOLDERID_Downloads, 16) == 0) f = folder("OLMON_DOWNLOADS", "Downloads");
    if (!f) return E_INVALIDARG;
    /* Paths here are taken as UTF-8; the caller frees the copy (CoTaskMemFree is free() under Mono). */
    n = strlen(f);
    *path = malloc((n + 1) * sizeof **path);
    for (i = 0, n = 0; f[i]; n++) {
        unsigned char c = (unsigned char)f[i];
        uint32_t u = c;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) u &= 0x3F >> more;
        for (i++; more-- && f[i]; i++) u = u << 6 | ((unsigned char)f[i] & 63);
        if (u >= 0x10000) { u -= 0x10000; (*path)[n++] = (uint16_t)(0xD800 + (u >> 10)); u = 0xDC00 + (u & 0x3FF); }
        (*path)[n] = (uint16_t)u;
    }
    (*path)[n] = 0;
    free(f);
    return 0;
}
