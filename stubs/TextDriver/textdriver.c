/* textdriver.c: a stand-in for the Microsoft Text Driver (*.txt; *.csv), for the tests and
 * for trying MidaTra on Linux. A small unixODBC driver that answers
 *     SELECT [DISTINCT] * | column[, column...] FROM <file>
 * over delimited text files in the folder named by Dbq (or DefaultDir) in the connection
 * string. Columns come from the file's section of schema.ini in that folder, or else from
 * the file's first line. Every column is text (SQL_VARCHAR); an empty field is NULL. Bytes
 * are read as UTF-8 where they form UTF-8, otherwise as Latin-1, when the client asks for
 * wide text. It exports ANSI entry points only: unixODBC's driver manager maps Mono's wide
 * calls onto them, and passes SQL_C_WCHAR through to SQLGetData.
 *
 * Build and register (as root; safe to run again):
 *   install -d /usr/local/lib/midatra
 *   cc -shared -fPIC -O2 -o /usr/local/lib/midatra/libtextdriver.so stubs/TextDriver/textdriver.c
 *   odbcinst -u -d -n 'Microsoft Text Driver (*.txt; *.csv)' >/dev/null 2>&1 || true
 *   printf '[Microsoft Text Driver (*.txt; *.csv)]\nDriver=/usr/local/lib/midatra/libtextdriver.so\n' \
 *       | odbcinst -i -d -r
 */
#include <sql.h>
#include <sqlext.h>
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char state[6]; char msg[1024]; } Diag;  /* msg[0] == 0: no record */
typedef struct { Diag diag; } Env;
typedef struct { Diag diag; char dir[4096]; } Dbc;
typedef struct {
    Diag diag;
    Dbc *dbc;
    char *text;         /* the file's contents; the fields point into it */
    int ncols;
    char **names;       /* result column names */
    long nrows;
    char ***rows;       /* rows[r][c]; NULL for an empty field */
    long cur;           /* current row; -1 before the first */
    int getcol;         /* column whose value SQLGetData has returned in part */
    size_t getoff;      /* how much of it has been returned */
} Stmt;

static SQLRETURN fail(Diag *d, const char *state, const char *fmt, const char *a, const char *b)
{
    char m[900];
    snprintf(m, sizeof m, fmt, a, b);
    strcpy(d->state, state);
    snprintf(d->msg, sizeof d->msg, "[ODBC Text Driver] %s", m);
    return SQL_ERROR;
}

static void copystr(const char *s, SQLCHAR *out, SQLLEN max, SQLSMALLINT *len)
{
    size_t n = strlen(s);
    if (len) *len = (SQLSMALLINT)n;
    if (out && max > 0) {
        if ((SQLLEN)n >= max) n = max - 1;
        memcpy(out, s, n);
        out[n] = 0;
    }
}

/* ---- reading the text file ---- */

/* Splits the record at *pp into fields, unquoting them in place, and moves *pp past its
 * line end (LF or CRLF). Returns the number of fields; *f is grown as needed. */
static int split(char **pp, char delim, char quote, char ***f, int *fmax)
{
    char *p = *pp;
    int n = 0;
    for (;;) {
        char *w = p, *start = p, c;
        if (quote && *p == quote) {
            for (p++; *p; ) {
                if (*p == quote) {
                    if (p[1] != quote) { p++; break; }
                    p++;
                }
                *w++ = *p++;
            }
        }
        while (*p && *p != delim && *p != '\n' && !(*p == '\r' && (p[1] == '\n' || !p[1])))
            *w++ = *p++;
        c = *p;
        *w = 0;
        if (n == *fmax) *f = realloc(*f, (*fmax = *fmax * 2 + 16) * sizeof(char *));
        (*f)[n++] = *start ? start : NULL;
        if (c == delim) { p++; continue; }
        if (c) p += c == '\r' && p[1] == '\n' ? 2 : 1;   /* the line end, now a 0 */
        break;
    }
    *pp = p;
    return n;
}

/* Finds the file in dir whose name matches name without regard to case. */
static int findfile(const char *dir, const char *name, char *path, size_t size)
{
    DIR *d = opendir(dir);
    struct dirent *e;
    int found = 0;
    if (!d) return 0;
    while (!found && (e = readdir(d)))
        if (!strcasecmp(e->d_name, name)) {
            snprintf(path, size, "%s/%s", dir, e->d_name);
            found = 1;
        }
    closedir(d);
    return found;
}

static char *readall(const char *path)
{
    FILE *fp = fopen(path, "rb");
    char *s;
    long n;
    if (!fp) return NULL;
    fseek(fp, 0, SEEK_END);
    n = ftell(fp);
    rewind(fp);
    s = malloc(n + 1);
    n = (long)fread(s, 1, n, fp);
    s[n] = 0;
    fclose(fp);
    return s;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static void setname(char ***names, int *n, int i, const char *name)
{
    if (i >= *n) {
        *names = realloc(*names, (i + 1) * sizeof(char *));
        memset(*names + *n, 0, (i + 1 - *n) * sizeof(char *));
        *n = i + 1;
    }
    free((*names)[i]);
    (*names)[i] = strdup(name);
}

/* Reads the section [table] of schema.ini in dir, if there is one. Returns 1 if found. */
static int schema(const char *dir, const char *table, char *delim, char *quote, int *header,
                  char ***names, int *ncols)
{
    char path[4200], *text, *line, *next;
    int in = 0, found = 0;
    if (!findfile(dir, "schema.ini", path, sizeof path) || !(text = readall(path))) return 0;
    for (line = text; line; line = next) {
        char *eq, *key, *val;
        if ((next = strchr(line, '\n'))) *next++ = 0;
        line = trim(line);
        if (*line == '[') {
            char *end = strchr(line, ']');
            if (end) *end = 0;
            in = !strcasecmp(trim(line + 1), table);
            found |= in;
            continue;
        }
        if (!in || !(eq = strchr(line, '='))) continue;
        *eq = 0;
        key = trim(line);
        val = trim(eq + 1);
        if (!strcasecmp(key, "Format")) {
            if (!strcasecmp(val, "TabDelimited")) *delim = '\t';
            else if (!strcasecmp(val, "CSVDelimited")) *delim = ',';
            else if (!strncasecmp(val, "Delimited(", 10) && val[10]) *delim = val[10];
        } else if (!strcasecmp(key, "TextDelimiter")) {
            *quote = *val;
        } else if (!strcasecmp(key, "ColNameHeader")) {
            *header = !strcasecmp(val, "True");
        } else if (!strncasecmp(key, "Col", 3) && isdigit((unsigned char)key[3]) && atoi(key + 3) > 0) {
            char *name = val, *end;
            if (*val == '"' && (end = strchr(val + 1, '"'))) name = val + 1;
            else end = val + strcspn(val, " \t");
            *end = 0;
            setname(names, ncols, atoi(key + 3) - 1, name);
        }
    }
    free(text);
    return found;
}

/* ---- the statement ---- */

static void closeresult(Stmt *s)
{
    int i;
    for (i = 0; i < s->ncols; i++) free(s->names[i]);
    for (i = 0; i < s->nrows; i++) free(s->rows[i]);
    free(s->names);
    free(s->rows);
    free(s->text);
    s->names = NULL;
    s->rows = NULL;
    s->text = NULL;
    s->ncols = 0;
    s->nrows = 0;
    s->cur = -1;
    s->getcol = 0;
}

/* Copies the next word of the statement to *out: a comma, a bracketed name, or a run of
 * other characters up to a space, comma or semicolon. */
static char *word(char **pp, char **out)
{
    char *p = *pp, *w = *out;
    while (isspace((unsigned char)*p)) p++;
    if (!*p) return NULL;
    if (*p == '[') {
        for (p++; *p && *p != ']'; ) *(*out)++ = *p++;
        if (*p) p++;
    } else if (*p == ',') *(*out)++ = *p++;
    else while (*p && !isspace((unsigned char)*p) && *p != ',' && *p != ';') *(*out)++ = *p++;
    *(*out)++ = 0;
    *pp = p;
    return w;
}

static int distinct_cols;

static int cmprows(const void *a, const void *b)
{
    char **x = *(char ***)a, **y = *(char ***)b;
    int i, c;
    for (i = 0; i < distinct_cols; i++) {
        if (!x[i] || !y[i]) c = (x[i] != NULL) - (y[i] != NULL);
        else c = strcmp(x[i], y[i]);
        if (c) return c;
    }
    return 0;
}

/* Runs SELECT [DISTINCT] * | col[, col...] FROM file, leaving the rows in s. */
static SQLRETURN run(Stmt *s, char *sql)
{
    char *p = sql, *words = malloc(2 * strlen(sql) + 2), *t = words, *w, *table = NULL;
    char *sel[256], path[4200], **f = NULL, *q, delim = ',', quote = '"', **fnames = NULL;
    int nsel = 0, star = 0, dist = 0, header = 1, nf = 0, fmax = 0, i, j, *map = NULL;
    long r;
    SQLRETURN rc = SQL_ERROR;

    if (!(w = word(&p, &t)) || strcasecmp(w, "SELECT")) goto syntax;
    w = word(&p, &t);
    if (w && !strcasecmp(w, "DISTINCT")) { dist = 1; w = word(&p, &t); }
    if (w && !strcmp(w, "*")) { star = 1; w = word(&p, &t); }
    else
        for (;;) {
            if (!w || !strcmp(w, ",") || nsel == 256) goto syntax;
            sel[nsel++] = w;
            w = word(&p, &t);
            if (!w || strcmp(w, ",")) break;
            w = word(&p, &t);
        }
    if (!w || strcasecmp(w, "FROM") || !(table = word(&p, &t))) goto syntax;
    while (isspace((unsigned char)*p) || *p == ';') p++;
    if (*p) goto syntax;

    if (!findfile(s->dbc->dir, table, path, sizeof path) || !(s->text = readall(path))) {
        fail(&s->diag, "42S02", "Could not find the file '%s' in the folder '%s'.", table, s->dbc->dir);
        goto done;
    }
    q = s->text;
    if (!schema(s->dbc->dir, table, &delim, &quote, &header, &fnames, &nf) || nf == 0) {
        /* no section, or one without ColN entries: the first line names the columns */
        int n = split(&q, delim, quote, &f, &fmax);
        for (i = 0; i < n; i++) setname(&fnames, &nf, i, f[i] ? f[i] : "");
        header = 0;
    }
    if (header) while (*q && *q++ != '\n');
    for (i = 0; i < nf; i++)
        if (!fnames[i] || !*fnames[i]) {
            char name[16];
            sprintf(name, "F%d", i + 1);
            setname(&fnames, &nf, i, name);
        }

    /* the result's columns, as positions in the file */
    s->ncols = star ? nf : nsel;
    map = malloc((s->ncols + 1) * sizeof(int));
    s->names = calloc(s->ncols + 1, sizeof(char *));
    for (i = 0; i < s->ncols; i++) {
        for (j = 0; !star && j < nf && strcasecmp(fnames[j], sel[i]); j++);
        if (j == nf) {
            fail(&s->diag, "42S22", "The file '%s' has no column named '%s'.", table, sel[i]);
            closeresult(s);
            goto done;
        }
        map[i] = star ? i : j;
        s->names[i] = strdup(fnames[map[i]]);
    }

    while (*q) {
        int n;
        if (*q == '\n' || (q[0] == '\r' && q[1] == '\n')) { q += *q == '\r' ? 2 : 1; continue; }
        n = split(&q, delim, quote, &f, &fmax);
        if (s->nrows % 1024 == 0) s->rows = realloc(s->rows, (s->nrows + 1024) * sizeof(char **));
        s->rows[s->nrows] = malloc((s->ncols + 1) * sizeof(char *));
        for (i = 0; i < s->ncols; i++) s->rows[s->nrows][i] = map[i] < n ? f[map[i]] : NULL;
        s->nrows++;
    }
    if (dist && s->nrows) {             /* sort, then drop repeats */
        distinct_cols = s->ncols;
        qsort(s->rows, s->nrows, sizeof(char **), cmprows);
        for (r = 1, i = 1; r < s->nrows; r++)
            if (cmprows(&s->rows[r], &s->rows[i - 1])) s->rows[i++] = s->rows[r];
            else free(s->rows[r]);
        s->nrows = i;
    }
    rc = SQL_SUCCESS;
    goto done;

syntax:
    fail(&s->diag, "42000", "Cannot understand the statement '%s'%s.", sql,
         " (this driver reads only SELECT [DISTINCT] * | column[, column...] FROM file)");
done:
    for (j = 0; j < nf; j++) free(fnames[j]);
    free(fnames);
    free(f);
    free(map);
    free(words);
    return rc;
}

/* ---- ODBC entry points ---- */

SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE in, SQLHANDLE *out)
{
    if (type == SQL_HANDLE_ENV) *out = calloc(1, sizeof(Env));
    else if (type == SQL_HANDLE_DBC) *out = calloc(1, sizeof(Dbc));
    else if (type == SQL_HANDLE_STMT) {
        Stmt *s = calloc(1, sizeof(Stmt));
        s->dbc = in;
        s->cur = -1;
        *out = s;
    } else return SQL_ERROR;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE h)
{
    if (type == SQL_HANDLE_STMT) closeresult(h);
    free(h);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetEnvAttr(SQLHENV h, SQLINTEGER attr, SQLPOINTER v, SQLINTEGER len)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetConnectAttr(SQLHDBC h, SQLINTEGER attr, SQLPOINTER v, SQLINTEGER len)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetStmtAttr(SQLHSTMT h, SQLINTEGER attr, SQLPOINTER v, SQLINTEGER len)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC h, SQLHWND win, SQLCHAR *in, SQLSMALLINT inlen,
                                   SQLCHAR *out, SQLSMALLINT outmax, SQLSMALLINT *outlen,
                                   SQLUSMALLINT completion)
{
    Dbc *d = h;
    char *cs = inlen == SQL_NTS ? strdup((char *)in) : strndup((char *)in, inlen), *p = cs;
    int dbq = 0;
    copystr(cs, out, outmax, outlen);
    strcpy(d->dir, ".");
    while (*p) {                    /* key=value;key={value};... */
        char *key = p, *val, *end;
        p += strcspn(p, "=;");
        if (*p != '=') { p += !!*p; continue; }
        *p++ = 0;
        if (*p == '{' && (end = strchr(p, '}'))) { val = p + 1; *end = 0; p = end + 1; }
        else { val = p; p += strcspn(p, ";"); if (*p) *p++ = 0; }
        while (*p == ';') p++;
        key = trim(key);
        if (!strcasecmp(key, "Dbq") || (!dbq && !strcasecmp(key, "DefaultDir"))) {
            snprintf(d->dir, sizeof d->dir, "%s", trim(val));
            dbq |= !strcasecmp(key, "Dbq");
        }
    }
    free(cs);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDisconnect(SQLHDBC h)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT h, SQLCHAR *text, SQLINTEGER len)
{
    Stmt *s = h;
    char *sql = len == SQL_NTS ? strdup((char *)text) : strndup((char *)text, len);
    SQLRETURN rc;
    s->diag.msg[0] = 0;
    closeresult(s);
    rc = run(s, sql);
    free(sql);
    return rc;
}

SQLRETURN SQL_API SQLNumResultCols(SQLHSTMT h, SQLSMALLINT *n)
{
    *n = (SQLSMALLINT)((Stmt *)h)->ncols;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLColAttribute(SQLHSTMT h, SQLUSMALLINT col, SQLUSMALLINT field, SQLPOINTER str,
                                  SQLSMALLINT max, SQLSMALLINT *len, SQLLEN *num)
{
    Stmt *s = h;
    SQLLEN v = 0;
    if (col < 1 || col > s->ncols) return fail(&s->diag, "07009", "Invalid column number.", "", "");
    switch (field) {
    case SQL_DESC_NAME: case SQL_COLUMN_NAME: case SQL_DESC_LABEL: case SQL_DESC_BASE_COLUMN_NAME:
        copystr(s->names[col - 1], str, max, len);
        return SQL_SUCCESS;
    case SQL_DESC_TYPE: case SQL_DESC_CONCISE_TYPE: v = SQL_VARCHAR; break;
    case SQL_DESC_LENGTH: case SQL_COLUMN_LENGTH: case SQL_DESC_OCTET_LENGTH:
    case SQL_DESC_DISPLAY_SIZE: case SQL_COLUMN_PRECISION: v = 255; break;
    case SQL_DESC_NULLABLE: v = SQL_NULLABLE; break;
    default:
        if (str) copystr("", str, max, len);
    }
    if (num) *num = v;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFetch(SQLHSTMT h)
{
    Stmt *s = h;
    s->getcol = 0;
    if (s->cur < s->nrows) s->cur++;
    return s->cur < s->nrows ? SQL_SUCCESS : SQL_NO_DATA;
}

/* Converts s to UTF-16 (SQLWCHAR): UTF-8 sequences where they are valid, any other byte
 * as Latin-1. Returns a malloc'd buffer and its length in bytes. */
static SQLWCHAR *wide(const unsigned char *s, size_t *bytes)
{
    SQLWCHAR *w = malloc((strlen((const char *)s) + 1) * 2 * sizeof(SQLWCHAR)), *o = w;
    while (*s) {
        unsigned c = *s, n = c > 0xF4 ? 0 : c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC2 ? 1 : 0, i;
        for (i = 1; i <= n && (s[i] & 0xC0) == 0x80; i++) c = (c << 6) | (s[i] & 0x3F);
        if (n && i > n) c &= (1u << (5 * n + 6)) - 1, s += n + 1;
        else c = *s++;
        if (c >= 0x10000) *o++ = 0xD800 + ((c - 0x10000) >> 10), c = 0xDC00 + (c & 0x3FF);
        *o++ = (SQLWCHAR)c;
    }
    *bytes = (o - w) * sizeof(SQLWCHAR);
    return w;
}

/* Returns the current row's value of col as SQL_C_CHAR or SQL_C_WCHAR, in parts if the
 * buffer is too small. */
SQLRETURN SQL_API SQLGetData(SQLHSTMT h, SQLUSMALLINT col, SQLSMALLINT ctype, SQLPOINTER buf,
                             SQLLEN max, SQLLEN *ind)
{
    Stmt *s = h;
    char *v, *data;
    size_t n, k, unit = ctype == SQL_C_WCHAR ? sizeof(SQLWCHAR) : 1;
    if (s->cur < 0 || s->cur >= s->nrows) return fail(&s->diag, "24000", "No current row.", "", "");
    if (col < 1 || col > s->ncols) return fail(&s->diag, "07009", "Invalid column number.", "", "");
    v = s->rows[s->cur][col - 1];
    if (!v) { if (ind) *ind = SQL_NULL_DATA; return SQL_SUCCESS; }
    data = unit == 1 ? v : (char *)wide((unsigned char *)v, &n);
    if (unit == 1) n = strlen(v);
    if (s->getcol != col) { s->getcol = col; s->getoff = 0; }
    else if (s->getoff >= n) { if (unit > 1) free(data); return SQL_NO_DATA; }
    n -= s->getoff;
    if (ind) *ind = (SQLLEN)n;
    k = (size_t)max >= unit && max > 0 ? ((size_t)max - unit) / unit * unit : 0;
    if (k > n) k = n;
    if (max >= (SQLLEN)unit) { memcpy(buf, data + s->getoff, k); memset((char *)buf + k, 0, unit); }
    s->getoff += k;
    if (unit > 1) free(data);
    if (k < n) {
        strcpy(s->diag.state, "01004");
        strcpy(s->diag.msg, "[ODBC Text Driver] String data, right truncated.");
        return SQL_SUCCESS_WITH_INFO;
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT h, SQLUSMALLINT option)
{
    if (option == SQL_CLOSE) closeresult(h);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLMoreResults(SQLHSTMT h)
{
    return SQL_NO_DATA;
}

SQLRETURN SQL_API SQLRowCount(SQLHSTMT h, SQLLEN *n)
{
    *n = -1;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetDiagRec(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLCHAR *state,
                                SQLINTEGER *native, SQLCHAR *msg, SQLSMALLINT max, SQLSMALLINT *len)
{
    Diag *d = h;    /* every handle starts with its Diag */
    if (rec != 1 || !d->msg[0]) return SQL_NO_DATA;
    if (state) memcpy(state, d->state, 6);
    if (native) *native = 0;
    copystr(d->msg, msg, max, len);
    return SQL_SUCCESS;
}

/* Asked for SQL_DRIVER_ODBC_VER (by the client) and SQL_DRIVER_NAME (by the driver manager). */
SQLRETURN SQL_API SQLGetInfo(SQLHDBC h, SQLUSMALLINT type, SQLPOINTER v, SQLSMALLINT max,
                             SQLSMALLINT *len)
{
    copystr(type == SQL_DRIVER_ODBC_VER ? "03.00" : type == SQL_DRIVER_NAME ? "libtextdriver.so" : "",
            v, max, len);
    return SQL_SUCCESS;
}

/* The driver manager needs this beside SQLGetDiagRec to take the driver's diagnostics. */
SQLRETURN SQL_API SQLGetDiagField(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLSMALLINT field,
                                  SQLPOINTER v, SQLSMALLINT max, SQLSMALLINT *len)
{
    Diag *d = h;
    if (rec == 0 && field == SQL_DIAG_NUMBER) *(SQLINTEGER *)v = d->msg[0] != 0;
    else if (rec != 1 || !d->msg[0]) return SQL_NO_DATA;
    else if (field == SQL_DIAG_SQLSTATE) copystr(d->state, v, max, len);
    else if (field == SQL_DIAG_MESSAGE_TEXT) copystr(d->msg, v, max, len);
    else if (field == SQL_DIAG_NATIVE) *(SQLINTEGER *)v = 0;
    else return SQL_ERROR;
    return SQL_SUCCESS;
}
