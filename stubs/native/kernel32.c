/* Stand-in for the Windows kernel32.dll on Linux (stubs/native, built by native.targets into
 * libkernel32.so). LoadLibraryEx / GetProcAddress / FreeLibrary / SetDllDirectory do the real
 * work over dlopen / dlsym / dlclose; CloseHandle and GetConsoleWindow are plain stand-ins
 * (there are no Windows handles nor a console window here). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <limits.h>
#include <stdio.h>
#include <string.h>

static char g_szDir[PATH_MAX];

/* Windows paths may use backslashes: turn them into slashes. */
static void pathFix(char *dst, const char *src, size_t n)
{
    size_t i;
    for (i = 0; i + 1 < n && src[i]; i++) dst[i] = (src[i] == '\\') ? '/' : src[i];
    dst[i] = 0;
}

int SetDllDirectory(const char *lpPathName)
{
    if (lpPathName == NULL) { g_szDir[0] = 0; return 1; }
    pathFix(g_szDir, lpPathName, sizeof g_szDir);
    return 1;
}

/* A bare name is searched as Windows does it in part: the SetDllDirectory folder, the
 * application's folder (the one this library was copied into, next to the assemblies), the
 * library search path, then the current folder. hFile and dwFlags are not used. */
void *LoadLibraryEx(const char *lpFileName, void *hFile, int dwFlags)
{
    char szName[PATH_MAX], szTry[2 * PATH_MAX + 4];
    void *h = NULL;
    Dl_info vInfo;
    (void)hFile; (void)dwFlags;
    if (lpFileName == NULL) { errno = EINVAL; return NULL; }
    pathFix(szName, lpFileName, sizeof szName);
    if (strchr(szName, '/') == NULL) {
        if (g_szDir[0]) {
            snprintf(szTry, sizeof szTry, "%s/%s", g_szDir, szName);
            h = dlopen(szTry, RTLD_NOW);
        }
        if (h == NULL && dladdr((void *)LoadLibraryEx, &vInfo) && vInfo.dli_fname && strrchr(vInfo.dli_fname, '/')) {
            snprintf(szTry, sizeof szTry, "%.*s/%s", (int)(strrchr(vInfo.dli_fname, '/') - vInfo.dli_fname), vInfo.dli_fname, szName);
            h = dlopen(szTry, RTLD_NOW);
        }
        if (h == NULL) h = dlopen(szName, RTLD_NOW);
        if (h == NULL) {
            snprintf(szTry, sizeof szTry, "./%s", szName);
            h = dlopen(szTry, RTLD_NOW);
        }
    } else {
        h = dlopen(szName, RTLD_NOW);
    }
    if (h == NULL) {
        fprintf(stderr, "kernel32 stand-in: LoadLibraryEx %s: %s\n", szName, dlerror());
        errno = ENOENT;
    }
    return h;
}

void *GetProcAddress(void *hModule, const char *lpProcName)
{
    void *p = (hModule && lpProcName) ? dlsym(hModule, lpProcName) : NULL;
    if (p == NULL) errno = ENOENT;
    return p;
}

int FreeLibrary(void *hModule)
{
    if (hModule == NULL || dlclose(hModule) != 0) { errno = EINVAL; return 0; }
    return 1;
}

int CloseHandle(void *hObject)
{
    (void)hObject;
    return 1;
}

void *GetConsoleWindow(void)
{
    return NULL;
}
