/* Stands in for winspool.drv's AddPrinterA and ClosePrinter, with their native signatures:
   PRINTER_INFO_2 passed by pointer (strings as char*, DWORDs as 32 bits), handles as pointers,
   a BOOL from ClosePrinter. A printer is a Win32_Printer instance of the WMI stand-in: a line
   of $windir/system32/wbem/Win32_Printer.txt (name=value pairs split by tabs, \ tab CR LF
   escaped as \\ \t \r \n). A failure returns 0 with Windows' error number as the last error
   (errno). */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/stat.h>

typedef struct {
    char *pServerName, *pPrinterName, *pShareName, *pPortName, *pDriverName, *pComment, *pLocation;
    void *pDevMode;
    char *pSepFile, *pPrintProcessor, *pDatatype, *pParameters;
    void *pSecurityDescriptor;
    unsigned int Attributes, Priority, DefaultPriority, StartTime, UntilTime, Status, cJobs,
        AveragePPM;
} PRINTER_INFO_2;

static char *opened[256]; /* the printers AddPrinterA opened; handle = index + 1 */

static char *wbem(const char *cls, char *buf, size_t n)
{
    const char *w = getenv("windir");
    if (!w || !*w) return NULL;
    snprintf(buf, n, "%s/system32", w); mkdir(buf, 0777);
    snprintf(buf, n, "%s/system32/wbem", w); mkdir(buf, 0777);
    snprintf(buf, n, "%s/system32/wbem/%s.txt", w, cls);
    return buf;
}

/* 1 when an instance in file has key equal to val (ignoring case), 0 when none (or no file),
   -1 when the file can't be read. */
static int has(const char *file, const char *key, const char *val)
{
    FILE *f = fopen(file, "r");
    char *line = NULL, *p, *v, *o;
    size_t n = 0, k = strlen(key);
    int found = 0;
    if (!f) return errno == ENOENT ? 0 : -1;
    while (!found && getline(&line, &n, f) > 0)
        for (p = line; p; p = strchr(p, '\t'), p = p ? p + 1 : NULL) {
            if (strncasecmp(p, key, k) || p[k] != '=') continue;
            for (v = o = p + k + 1; *v && !strchr("\t\r\n", *v); v++, o++) {
                if (*v == '\\' && v[1]) v++, *v = *v == 't' ? '\t' : *v == 'r' ? '\r' : *v == 'n' ? '\n' : *v;
                *o = *v;
            }
            *o = 0;
            found = !strcasecmp(p + k + 1, val);
            break;
        }
    free(line);
    fclose(f);
    return found;
}

static void put(FILE *f, const char *sep, const char *key, const char *val)
{
    if (!val) return;
    fprintf(f, "%s%s=", sep, key);
    for (; *val; val++)
        if (strchr("\\\t\r\n", *val)) fprintf(f, "\\%c", *val == '\t' ? 't' : *val == '\r' ? 'r' : *val == '\n' ? 'n' : '\\');
        else fputc(*val, f);
}

static void *fail(int e) { errno = e; return NULL; }

void *AddPrinterA(char *pName, unsigned int Level, PRINTER_INFO_2 *pPrinter)
{
    PRINTER_INFO_2 p = *pPrinter;
    char printers[4096], ports[4096], host[256] = "";
    size_t port = p.pPortName ? strlen(p.pPortName) : 0;
    int i, dflt;
    FILE *f;
    gethostname(host, sizeof host);
    if (pName && *pName && strcasecmp(pName + strspn(pName, "\\"), host)) return fail(1722); /* RPC_S_SERVER_UNAVAILABLE */
    if (Level != 2) return fail(124);                                 /* ERROR_INVALID_LEVEL */
    if (!p.pPrinterName || !*p.pPrinterName || strpbrk(p.pPrinterName, "\\,\t\r\n"))
        return fail(1801);                                            /* ERROR_INVALID_PRINTER_NAME */
    if (!p.pDriverName || !*p.pDriverName) return fail(1797);         /* ERROR_UNKNOWN_PRINTER_DRIVER */
    if (!wbem("Win32_Printer", printers, sizeof printers) || !wbem("Win32_TCPIPPrinterPort", ports, sizeof ports))
        return fail(3);                                               /* ERROR_PATH_NOT_FOUND */
    if ((i = has(printers, "Name", p.pPrinterName))) return fail(i > 0 ? 1802 : 5); /* ERROR_PRINTER_ALREADY_EXISTS */
    /* a port made by newprinterport (Win32_TCPIPPrinterPort), or a local one such as LPT1: or FILE: */
    if (!port || (p.pPortName[port - 1] != ':' && has(ports, "Name", p.pPortName) != 1))
        return fail(1796);                                            /* ERROR_UNKNOWN_PORT */
    for (i = 0; i < 256 && opened[i]; i++);
    if (i == 256) return fail(8);                                     /* ERROR_NOT_ENOUGH_MEMORY */
    dflt = has(printers, "Default", "True") != 1;                    /* the first printer is the default */
    if (!(f = fopen(printers, "a"))) return fail(5);                  /* ERROR_ACCESS_DENIED */
    put(f, "", "Name", p.pPrinterName); put(f, "\t", "PortName", p.pPortName);
    put(f, "\t", "ShareName", p.pShareName); put(f, "\t", "Default", dflt ? "True" : "False");
    put(f, "\t", "Local", "True"); put(f, "\t", "Network", "False");
    put(f, "\t", "DriverName", p.pDriverName); put(f, "\t", "Comment", p.pComment);
    put(f, "\t", "Location", p.pLocation);
    fputc('\n', f);
    if (fclose(f)) return fail(5);
    opened[i] = strdup(p.pPrinterName);
    return (void *)(long)(i + 1);
}

int ClosePrinter(void *handle)
{
    long hPrinter = (long)handle;
    if (hPrinter < 1 || hPrinter > 256 || !opened[hPrinter - 1]) { fail(6); return 0; } /* ERROR_INVALID_HANDLE */
    free(opened[hPrinter - 1]);
    opened[hPrinter - 1] = NULL;
    return 1;
}
