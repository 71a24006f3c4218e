/* Stand-in for the Windows user32.dll on Linux (stubs/native, built by native.targets into
 * libuser32.so). Plain stand-ins: there is no desktop here. MessageBoxW writes the box to stderr
 * and answers its default button, as if the user pressed Enter; no window is ever found, and a
 * message to a window is not delivered. */
#include <stdio.h>

#define IDOK 1
#define IDCANCEL 2
#define IDABORT 3
#define IDRETRY 4
#define IDIGNORE 5
#define IDYES 6
#define IDNO 7

static void textPut(const unsigned short *s)
{
    for (; s && *s; s++) fputc(*s < 128 ? (int)*s : '?', stderr);
}

int MessageBoxW(void *hWnd, const unsigned short *lpText, const unsigned short *lpCaption, unsigned int uType)
{
    /* buttons of each MB_ type, first to last; MB_DEFBUTTONn (bits 8-11) picks the default */
    static const int aButtons[7][3] = {
        { IDOK }, { IDOK, IDCANCEL }, { IDABORT, IDRETRY, IDIGNORE }, { IDYES, IDNO, IDCANCEL },
        { IDYES, IDNO }, { IDRETRY, IDCANCEL }, { IDCANCEL, IDRETRY, IDOK }
    };
    unsigned int uBox = uType & 0xF, uDef = (uType >> 8) & 0xF;
    int iRet;
    (void)hWnd;
    if (uBox > 6) uBox = 0;
    iRet = (uDef < 3 && aButtons[uBox][uDef]) ? aButtons[uBox][uDef] : aButtons[uBox][0];
    fputs("user32 stand-in: MessageBox [", stderr);
    textPut(lpCaption);
    fputs("] ", stderr);
    textPut(lpText);
    fprintf(stderr, " -> %d\n", iRet);
    return iRet;
}

int FindWindowA(const char *lpClassName, const char *lpWindowName)
{
    (void)lpClassName; (void)lpWindowName;
    return 0;
}

int FindWindowExA(int hwndParent, int hwndChildAfter, const char *lpClassName, const char *lpWindowName)
{
    (void)hwndParent; (void)hwndChildAfter; (void)lpClassName; (void)lpWindowName;
    return 0;
}

int SendMessageA(int hWnd, int Msg, int wParam, int lParam)
{
    (void)hWnd; (void)Msg; (void)wParam; (void)lParam;
    return 0;
}
