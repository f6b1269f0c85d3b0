/*
 * Stand-in for the ODBC drivers of SQL Anywhere, DB2, dBase and Informix that can't be had here.
 * odbcinst.ini (beside this file) registers this library under their driver names. It is
 * Debian's SQLite ODBC driver (libsqlite3odbc, linked in as a dependency: it serves every ODBC
 * call) plus what those engines give the SQL that P8Client and the collectors send:
 *  - SQLite functions db_property('charset') (P8Client's probe on SQL Anywhere) and charindex();
 *  - the login's schema: the SQLite file is attached under the UID (DBA.table);
 *  - the drivers' own keys for the data: DBF / DatabaseFile / DBQ / DefaultDir name the SQLite
 *    file (a folder holds one); a database name maps to $StandInDataFolder/<host>/<name>.db
 *    (or $StandInDataFolder/<name>.db), as DbStandIn does; that file is handed to the SQLite
 *    driver as Database=, with NoCreat=1 (a missing database is an error, not a new file).
 * Built and installed by the .ci/run step (ci-steps-db.sh).
 */
#include <dirent.h>
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sqlite3.h>

typedef short SQLRETURN;
typedef SQLRETURN (*tDriverConnect)(void *, void *, unsigned char *, short, unsigned char *, short, short *, unsigned short);

static char gOwner[128];

/* value of key in "k=v;k={v};..." (case-insensitive), "" when missing */
static void xValue(const char *sConn, const char *sKey, char *sOut, size_t n)
{
    const char *p = sConn;
    size_t k = strlen(sKey);
    sOut[0] = 0;
    while (*p) {
        while (*p == ';' || *p == ' ') p++;
        const char *e = strchr(p, '=');
        if (!e) return;
        const char *v = e + 1, *ve;
        if (*v == '{') { v++; ve = strchr(v, '}'); } else ve = strchr(v, ';');
        if (!ve) ve = v + strlen(v);
        if ((size_t)(e - p) == k && strncasecmp(p, sKey, k) == 0) {
            size_t m = (size_t)(ve - v) < n - 1 ? (size_t)(ve - v) : n - 1;
            memcpy(sOut, v, m); sOut[m] = 0;
            return;
        }
        p = *ve == '}' ? ve + 1 : ve;
        while (*p && *p != ';') p++;
    }
}

static int xIsSqlite(const char *sFile)
{
    char b[16] = {0};
    FILE *f = fopen(sFile, "rb");
    if (!f) return 0;
    size_t n = fread(b, 1, 16, f);
    fclose(f);
    return n == 16 && memcmp(b, "SQLite format 3", 16) == 0;
}

static int xCmp(const struct dirent **a, const struct dirent **b) { return strcmp((*a)->d_name, (*b)->d_name); }

/* folder: its first SQLite file by name */
static void xFolderFile(const char *sFolder, char *sOut, size_t n)
{
    struct dirent **arr;
    int c = scandir(sFolder, &arr, NULL, xCmp);
    snprintf(sOut, n, "%s/(no SQLite file)", sFolder);
    for (int i = 0; i < c; i++) {
        char s[4096];
        snprintf(s, sizeof s, "%s/%s", sFolder, arr[i]->d_name);
        if (xIsSqlite(s)) { snprintf(sOut, n, "%s", s); break; }
    }
    for (int i = 0; i < c; i++) free(arr[i]);
    if (c >= 0) free(arr);
}

static void xSqliteFile(const char *sConn, char *sOut, size_t n)
{
    static const char *arrFile[] = {"DBF", "DatabaseFile", "DBQ", "DefaultDir", "Database"};
    char v[4096], sHost[256], sDir[2048];
    struct stat st;
    for (int i = 0; i < 5; i++) {
        xValue(sConn, arrFile[i], v, sizeof v);
        if (v[0] && (v[0] == '/' || stat(v, &st) == 0)) {
            if (stat(v, &st) == 0 && S_ISDIR(st.st_mode)) xFolderFile(v, sOut, n);
            else snprintf(sOut, n, "%s", v);
            return;
        }
    }
    xValue(sConn, "Database", v, sizeof v);
    if (!v[0]) xValue(sConn, "DBN", v, sizeof v);
    xValue(sConn, "Hostname", sHost, sizeof sHost);
    if (!sHost[0]) xValue(sConn, "Host", sHost, sizeof sHost);
    if (!sHost[0]) xValue(sConn, "Server", sHost, sizeof sHost);
    for (char *p = sHost; *p; p++) if (strchr("/\\:,", *p)) *p = '_';
    snprintf(sDir, sizeof sDir, "%s", getenv("StandInDataFolder") ? getenv("StandInDataFolder") : ".");
    if (sHost[0]) snprintf(sOut, n, "%s/%s/%s.db", sDir, sHost, v);
    else snprintf(sOut, n, "%s/%s.db", sDir, v);
}

SQLRETURN SQLDriverConnect(void *hdbc, void *hwnd, unsigned char *sIn, short iIn, unsigned char *sOut,
                           short iOutMax, short *iOut, unsigned short iCompletion)
{
    static tDriverConnect fnReal;
    if (!fnReal) fnReal = (tDriverConnect)dlsym(dlopen(REAL_DRIVER, RTLD_NOW), "SQLDriverConnect");
    size_t n = iIn < 0 ? strlen((char *)sIn) : (size_t)iIn;
    char *sConn = calloc(n + 1, 1), sFile[4096];
    memcpy(sConn, sIn, n);
    xValue(sConn, "UID", gOwner, sizeof gOwner);
    if (!gOwner[0]) xValue(sConn, "User ID", gOwner, sizeof gOwner);
    xSqliteFile(sConn, sFile, sizeof sFile);
    char *sNew = malloc(n + strlen(sFile) + 32);
    sprintf(sNew, "Database=%s;NoCreat=1;%s", sFile, sConn);
    SQLRETURN r = fnReal(hdbc, hwnd, (unsigned char *)sNew, -3, sOut, iOutMax, iOut, iCompletion);
    free(sNew);
    free(sConn);
    return r;
}

/* db_property('charset'): text reaches the client already decoded, as from a database in the
   client's code page, so the client converts nothing */
static void fnDbProperty(sqlite3_context *c, int n, sqlite3_value **v)
{
    const char *s = (const char *)sqlite3_value_text(v[0]);
    if (s && strcasecmp(s, "charset") == 0) sqlite3_result_text(c, "cp936", -1, SQLITE_STATIC);
    else sqlite3_result_null(c);
}

/* charindex(find, s [, start]): 1-based character position, 0 when not found */
static void fnCharIndex(sqlite3_context *c, int n, sqlite3_value **v)
{
    const unsigned char *f = sqlite3_value_text(v[0]), *s = sqlite3_value_text(v[1]);
    if (!f || !s) { sqlite3_result_null(c); return; }
    int iStart = n > 2 ? sqlite3_value_int(v[2]) : 1, i = 1;
    for (const unsigned char *p = s; *p; i++) {
        if (i >= iStart && strncmp((const char *)p, (const char *)f, strlen((const char *)f)) == 0) {
            sqlite3_result_int(c, i);
            return;
        }
        do p++; while ((*p & 0xC0) == 0x80);
    }
    sqlite3_result_int(c, 0);
}

static int xInit(sqlite3 *db, char **sErr, const void *api)
{
    sqlite3_create_function(db, "db_property", 1, SQLITE_UTF8, NULL, fnDbProperty, NULL, NULL);
    sqlite3_create_function(db, "charindex", -1, SQLITE_UTF8, NULL, fnCharIndex, NULL, NULL);
    const char *sFile = sqlite3_db_filename(db, "main");
    if (gOwner[0] && sFile && sFile[0] && strcasecmp(gOwner, "main") && strcasecmp(gOwner, "temp")) {
        char *sSql = sqlite3_mprintf("ATTACH DATABASE %Q AS %Q", sFile, gOwner);
        sqlite3_exec(db, sSql, NULL, NULL, NULL);
        sqlite3_free(sSql);
    }
    return SQLITE_OK;
}

__attribute__((constructor)) static void xLoad(void)
{
    sqlite3_auto_extension((void (*)(void))xInit);
}
