/* Example native handler of the dispatcher (007): exp_Init keeps the realloc callback,
 * exp_Exchange answers <res xmlns="mitetia/example/native" func="reverse"> holding the request
 * bytes reversed (growing the caller's buffer through the callback when needed), exp_Term says
 * how many requests it served on stderr. */
#include <stdio.h>
#include <string.h>

typedef void *(*fRealloc)(void *p, int len);
static fRealloc g_fRealloc;
static int g_n;

int exp_Init(const char *szRegPath, fRealloc f)
{
    (void)szRegPath;
    g_fRealloc = f;
    g_n = 0;
    return 0;
}

int exp_Exchange(const unsigned char *in, int lenIn, unsigned char **out, int *lenOut, int *lenOutTot)
{
    static const char head[] = "<res xmlns=\"mitetia/example/native\" func=\"reverse\"><param>";
    static const char tail[] = "</param></res>";
    int i, h = (int)strlen(head), t = (int)strlen(tail), len;
    len = h + 5 * lenIn + t;   /* room for every byte escaped */
    if (len > *lenOutTot) {
        *out = g_fRealloc(*out, len);
        if (*out == NULL) return -1;
        *lenOutTot = len;
    }
    memcpy(*out, head, h);
    len = h;
    for (i = lenIn - 1; i >= 0; i--) {
        unsigned char c = in[i];
        if (c == '<') { memcpy(*out + len, "&lt;", 4); len += 4; }
        else if (c == '>') { memcpy(*out + len, "&gt;", 4); len += 4; }
        else if (c == '&') { memcpy(*out + len, "&amp;", 5); len += 5; }
        else (*out)[len++] = c;
    }
    memcpy(*out + len, tail, t);
    *lenOut = len + t;
    g_n++;
    return 0;
}

int exp_Term(void)
{
    fprintf(stderr, "exampleHandler: exp_Term after %d requests\n", g_n);
    return 0;
}
