/* Stand-in for the Windows iphlpapi.dll on Linux (stubs/native, built by native.targets into
 * libiphlpapi.so). GetExtendedTcpTable does the real work for IPv4 (AF_INET) and the classes
 * TCP_TABLE_OWNER_PID_LISTENER / _CONNECTIONS / _ALL: it reads the TCP sockets from
 * /proc/net/tcp (and the IPv4 ones of /proc/net/tcp6: v4-mapped or "any"), finds the owning
 * process of each by its socket inode in /proc/<pid>/fd, and writes a MIB_TCPTABLE_OWNER_PID:
 * dwNumEntries, then rows of dwState, dwLocalAddr, dwLocalPort, dwRemoteAddr, dwRemotePort,
 * dwOwningPid (addresses and ports in network byte order, states as MIB_TCP_STATE). */
#include <arpa/inet.h>
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define NO_ERROR 0
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_PARAMETER 87
#define ERROR_NOT_SUPPORTED 50
#define AF_INET_WIN 2

typedef struct {
    unsigned int dwState, dwLocalAddr, dwLocalPort, dwRemoteAddr, dwRemotePort, dwOwningPid;
} MIB_TCPROW_OWNER_PID;

typedef struct { MIB_TCPROW_OWNER_PID row; unsigned long inode; } ROW;

/* Linux TCP state (include/net/tcp_states.h) -> MIB_TCP_STATE */
static unsigned int stateWin(int st)
{
    static const unsigned int a[] = { 0, 5, 3, 4, 6, 7, 11, 1, 8, 10, 2, 9 };
    return (st > 0 && st < 12) ? a[st] : 12;
}

/* "0100007F" (tcp) or "0000000000000000FFFF00000100007F" (tcp6) -> IPv4 in network order;
 * returns 0 when a tcp6 address is not IPv4 (neither v4-mapped nor "any"). */
static int addr4(const char *s, unsigned int *p)
{
    unsigned int w[4];
    if (strlen(s) == 8) return sscanf(s, "%8x", p) == 1;
    if (sscanf(s, "%8x%8x%8x%8x", &w[0], &w[1], &w[2], &w[3]) != 4) return 0;
    if (w[0] || w[1] || (w[2] && w[2] != 0xFFFF0000u) || (!w[2] && w[3])) return 0;
    *p = w[3];
    return 1;
}

static int tableRead(const char *fn, ROW **pa, int *pn, int *pcap, int cls)
{
    char line[512], la[40], ra[40];
    unsigned int lp, rp, st;
    unsigned long inode;
    FILE *f = fopen(fn, "r");
    if (f == NULL) return 0;
    if (fgets(line, sizeof line, f) == NULL) { fclose(f); return 0; }
    while (fgets(line, sizeof line, f)) {
        ROW r;
        if (sscanf(line, " %*d: %39[0-9A-Fa-f]:%x %39[0-9A-Fa-f]:%x %x %*s %*s %*s %*s %*s %lu",
                   la, &lp, ra, &rp, &st, &inode) != 6) continue;
        if ((cls == 3 && st != 0x0A) || (cls == 4 && st == 0x0A)) continue;
        memset(&r, 0, sizeof r);
        if (!addr4(la, &r.row.dwLocalAddr) || !addr4(ra, &r.row.dwRemoteAddr)) continue;
        r.row.dwState = stateWin((int)st);
        r.row.dwLocalPort = htons((unsigned short)lp);
        r.row.dwRemotePort = htons((unsigned short)rp);
        r.inode = inode;
        if (*pn == *pcap) {
            ROW *a2 = realloc(*pa, sizeof(ROW) * (*pcap = *pcap * 2 + 16));
            if (a2 == NULL) { fclose(f); return -1; }
            *pa = a2;
        }
        (*pa)[(*pn)++] = r;
    }
    fclose(f);
    return 0;
}

/* owning pid of each row: the process that has "socket:[inode]" among its fds */
static void pidsFind(ROW *a, int n)
{
    DIR *dp = opendir("/proc"), *df;
    struct dirent *ep, *ef;
    char fn[600], lnk[64];
    int i, left = 0;
    for (i = 0; i < n; i++) if (a[i].inode) left++;
    if (dp == NULL) return;
    while (left > 0 && (ep = readdir(dp)) != NULL) {
        if (!isdigit((unsigned char)ep->d_name[0])) continue;
        snprintf(fn, sizeof fn, "/proc/%s/fd", ep->d_name);
        if ((df = opendir(fn)) == NULL) continue;
        while ((ef = readdir(df)) != NULL) {
            unsigned long inode;
            ssize_t k;
            if (ef->d_name[0] == '.') continue;
            snprintf(fn, sizeof fn, "/proc/%s/fd/%s", ep->d_name, ef->d_name);
            k = readlink(fn, lnk, sizeof lnk - 1);
            if (k <= 0) continue;
            lnk[k] = 0;
            if (sscanf(lnk, "socket:[%lu]", &inode) != 1) continue;
            for (i = 0; i < n; i++)
                if (a[i].inode == inode && a[i].row.dwOwningPid == 0) {
                    a[i].row.dwOwningPid = (unsigned int)atoi(ep->d_name);
                    left--;
                }
        }
        closedir(df);
    }
    closedir(dp);
}

static int rowCmp(const void *x, const void *y)
{
    const MIB_TCPROW_OWNER_PID *a = &((const ROW *)x)->row, *b = &((const ROW *)y)->row;
    unsigned int k1[4] = { ntohl(a->dwLocalAddr), ntohs(a->dwLocalPort), ntohl(a->dwRemoteAddr), ntohs(a->dwRemotePort) };
    unsigned int k2[4] = { ntohl(b->dwLocalAddr), ntohs(b->dwLocalPort), ntohl(b->dwRemoteAddr), ntohs(b->dwRemotePort) };
    int i;
    for (i = 0; i < 4; i++) if (k1[i] != k2[i]) return k1[i] < k2[i] ? -1 : 1;
    return 0;
}

unsigned int GetExtendedTcpTable(void *pTcpTable, unsigned int *pdwSize, int bOrder,
                                 unsigned int ulAf, int TableClass, unsigned int Reserved)
{
    ROW *a = NULL;
    int n = 0, cap = 0, i;
    unsigned int need;
    (void)Reserved;
    if (pdwSize == NULL) return ERROR_INVALID_PARAMETER;
    if (ulAf != AF_INET_WIN || TableClass < 3 || TableClass > 5) return ERROR_NOT_SUPPORTED;
    if (tableRead("/proc/net/tcp", &a, &n, &cap, TableClass) < 0 ||
        tableRead("/proc/net/tcp6", &a, &n, &cap, TableClass) < 0) { free(a); return 8; }
    need = 4 + (unsigned int)n * sizeof(MIB_TCPROW_OWNER_PID);
    /* the size asked leaves room for 16 sockets opened between the caller's two calls */
    if (pTcpTable == NULL || *pdwSize < need) {
        *pdwSize = need + 16 * sizeof(MIB_TCPROW_OWNER_PID);
        free(a);
        return ERROR_INSUFFICIENT_BUFFER;
    }
    pidsFind(a, n);
    if (bOrder) qsort(a, n, sizeof(ROW), rowCmp);
    *(unsigned int *)pTcpTable = (unsigned int)n;
    for (i = 0; i < n; i++)
        memcpy((char *)pTcpTable + 4 + i * sizeof(MIB_TCPROW_OWNER_PID), &a[i].row, sizeof(MIB_TCPROW_OWNER_PID));
    free(a);
    return NO_ERROR;
}
