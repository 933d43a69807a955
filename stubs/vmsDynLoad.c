/* Stand-in for vmsDynLoad.dll: loads a computation module and calls one of its
   functions, and serves data sheets.
   A data sheet file (.vdt) is this stand-in's own text format: a version line, a title line, a line
   of column type codes (1 whole number, 2 real number, 3 text), then one line a row; values are
   separated by commas. Rows and columns count from 0. A loaded data sheet has a handle above 0;
   functions given both a file name and a handle use the loaded sheet where the handle is above 0,
   else read the file. */
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include "vmsDynLoad.h"

#define VDT_VERSION "vdt 1.0"
#define MAX_SHEETS 256

static dataSheet *sheets[MAX_SHEETS];
static long maxWorkMemory = 0; /* MB; 0: no limit */

int vmsDynLoadDll(dllArgument *lps, short *intArgs, double *dblArgs, int *lngArgs,
                  char *strArg1, char *strArg2, char *statusFileName, char *resultFileName,
                  char *stopFileName, char *sysOptionFilePath, int hwndMsg, int hwndCtl, int memorySize)
{
    void *lib = dlopen(lps->dllPath, RTLD_NOW);
    dllFunction fun;
    if (lib == NULL) return -1;
    fun = (dllFunction)dlsym(lib, lps->funName);
    if (fun == NULL) return -2;
    return fun(lps, intArgs, dblArgs, lngArgs, strArg1, strArg2, statusFileName, resultFileName,
               stopFileName, sysOptionFilePath, hwndMsg, hwndCtl, memorySize);
}

char *readLine(FILE *fp)
{
    char *line = NULL;
    size_t n = 0;
    if (getline(&line, &n, fp) < 0) {
        free(line);
        return NULL;
    }
    line[strcspn(line, "\r\n")] = 0;
    return line;
}

/* Splits line in place at sep into at least want fields (missing ones empty). */
char **split(char *line, char sep, int want, int *count)
{
    int n = 1, i;
    char *p, **f, seps[2] = {sep, 0};
    for (p = line; *p; p++) n += *p == sep;
    f = malloc(sizeof(char *) * (n > want ? n : want));
    for (i = 0, p = line; i < n; i++) {
        f[i] = p;
        p += strcspn(p, seps);
        if (*p) *p++ = 0;
    }
    for (; i < want; i++) f[i] = "";
    *count = n;
    return f;
}

void freeSheet(dataSheet *s)
{
    int r;
    if (s == NULL) return;
    for (r = 0; r < s->nRow; r++) {
        free(s->rows[r][0]);
        free(s->rows[r]);
    }
    if (s->titles) free(s->titles[0]);
    free(s->titles);
    free(s->rows);
    free(s->types);
    free(s->version);
    free(s);
}

/* Sets the column types from codes, type codes separated by commas (splits codes in place). */
static void setTypes(dataSheet *s, char *codes)
{
    int c, n;
    char **f = split(codes, ',', s->nCol, &n);
    for (c = 0; c < s->nCol; c++) s->types[c] = (short)atoi(f[c]);
    free(f);
}

/* Reads a .vdt, or with isCsv a text file of a title line and rows (all columns text). */
dataSheet *readSheet(const char *file, int isCsv)
{
    struct stat st;
    FILE *fp;
    dataSheet *s;
    char *line;
    int c, n;
    if (stat(file, &st) != 0 || (maxWorkMemory > 0 && st.st_size > maxWorkMemory * 1048576L)) return NULL;
    if ((fp = fopen(file, "r")) == NULL) return NULL;
    s = calloc(1, sizeof *s);
    s->version = isCsv ? strdup(VDT_VERSION) : readLine(fp);
    line = s->version ? readLine(fp) : NULL;
    if (line == NULL) {
        fclose(fp);
        freeSheet(s);
        return NULL;
    }
    s->titles = split(line, ',', 0, &s->nCol);
    s->types = malloc(sizeof(short) * s->nCol);
    for (c = 0; c < s->nCol; c++) s->types[c] = 3;
    if (!isCsv && (line = readLine(fp)) != NULL) {
        setTypes(s, line);
        free(line);
    }
    while ((line = readLine(fp)) != NULL) {
        if (*line == 0) {
            free(line);
            continue;
        }
        s->rows = realloc(s->rows, sizeof(char **) * (s->nRow + 1));
        s->rows[s->nRow++] = split(line, ',', s->nCol, &n);
    }
    fclose(fp);
    return s;
}

static dataSheet *loaded(int ds)
{
    return ds > 0 && ds <= MAX_SHEETS ? sheets[ds - 1] : NULL;
}

static int addSheet(dataSheet *s)
{
    int i;
    for (i = 0; s != NULL && i < MAX_SHEETS; i++)
        if (sheets[i] == NULL) {
            sheets[i] = s;
            return i + 1;
        }
    freeSheet(s);
    return 0;
}

/* The sheet of a handle above 0, else the file read; release it with done. */
static dataSheet *use(const char *file, int ds)
{
    return ds > 0 ? loaded(ds) : readSheet(file, 0);
}

static void done(dataSheet *s, int ds)
{
    if (ds <= 0) freeSheet(s);
}

static const char *cell(dataSheet *s, int row, int col)
{
    return s->rows[row][col];
}

static double cellDouble(dataSheet *s, int row, int col)
{
    return s->types[col] == 3 ? 0 : atof(cell(s, row, col));
}

static int validCol(dataSheet *s, int col)
{
    return s != NULL && col >= 0 && col < s->nCol;
}

static int validCell(dataSheet *s, int row, int col)
{
    return validCol(s, col) && row >= 0 && row < s->nRow;
}

/* Writes a number cell with a printf format: whole-number conversions get a long, others a double. */
static void formatCell(char *out, size_t size, dataSheet *s, int row, int col, const char *format)
{
    const char *conv;
    if (format == NULL || *format == 0 || s->types[col] == 3) {
        snprintf(out, size, "%s", cell(s, row, col));
        return;
    }
    conv = format + strcspn(format, "diouxXeEfFgGaA");
    if (*conv && strchr("diouxX", *conv))
        snprintf(out, size, format, atol(cell(s, row, col)));
    else
        snprintf(out, size, format, atof(cell(s, row, col)));
}

void joinInto(char *out, char **fields, int n)
{
    int i;
    *out = 0;
    for (i = 0; i < n; i++) {
        if (i) strcat(out, ",");
        strcat(out, fields[i]);
    }
}

static void printFields(FILE *fp, char **fields, int n)
{
    int i;
    for (i = 0; i < n; i++) fprintf(fp, i ? ",%s" : "%s", fields[i]);
    fprintf(fp, "\n");
}

/* With prefix, a first whole-number column "iter" holding prefix is added. */
static void writeHeader(FILE *fp, dataSheet *s, const char *prefix)
{
    int c;
    fprintf(fp, "%s\n%s", s->version, prefix ? "iter," : "");
    printFields(fp, s->titles, s->nCol);
    fprintf(fp, "%s", prefix ? "1," : "");
    for (c = 0; c < s->nCol; c++) fprintf(fp, c ? ",%d" : "%d", s->types[c]);
    fprintf(fp, "\n");
}

static void writeRow(FILE *fp, dataSheet *s, int row, const char *prefix)
{
    if (prefix) fprintf(fp, "%s,", prefix);
    printFields(fp, s->rows[row], s->nCol);
}

/* Writes the rows whose keep flag is set (all where keep is NULL) as a .vdt; 0 on success. */
static int writeVdt(dataSheet *s, const char *file, const char *keep, const char *prefix)
{
    FILE *fp;
    int r;
    if (s == NULL || (fp = fopen(file, "w")) == NULL) return -1;
    writeHeader(fp, s, prefix);
    for (r = 0; r < s->nRow; r++)
        if (keep == NULL || keep[r]) writeRow(fp, s, r, prefix);
    fclose(fp);
    return 0;
}

/* A title line and the rows as comma-separated text, numbers in format when it is not empty. */
int writeText(dataSheet *s, const char *file, const char *format)
{
    FILE *fp;
    char buf[1024];
    int r, c;
    if (s == NULL || (fp = fopen(file, "w")) == NULL) return -1;
    printFields(fp, s->titles, s->nCol);
    for (r = 0; r < s->nRow; r++) {
        for (c = 0; c < s->nCol; c++) {
            formatCell(buf, sizeof buf, s, r, c, format);
            fprintf(fp, c ? ",%s" : "%s", buf);
        }
        fprintf(fp, "\n");
    }
    fclose(fp);
    return 0;
}

void getDataSheetVersion(char *binFileName, int ds, char *dsVersion)
{
    dataSheet *s = use(binFileName, ds);
    strcpy(dsVersion, s ? s->version : "");
    done(s, ds);
}

int getDataSheetNumCols(char *binFileName, int ds)
{
    dataSheet *s = use(binFileName, ds);
    int n = s ? s->nCol : 0;
    done(s, ds);
    return n;
}

int getDataSheetInfos(char *binFileName, int ds, short *types, int *nRows, char *titles)
{
    dataSheet *s = use(binFileName, ds);
    int n = s ? s->nCol : 0;
    if (s != NULL) {
        memcpy(types, s->types, sizeof(short) * s->nCol);
        *nRows = s->nRow;
        joinInto(titles, s->titles, s->nCol);
    }
    done(s, ds);
    return n;
}

/* The distinct values of a column in the order first seen, with their counts; the number of them. */
static int distinct(dataSheet *s, int col, char *colStrs, int *counts)
{
    const char **seen;
    int n = 0, r, i;
    if (!validCol(s, col)) return 0;
    seen = malloc(sizeof(char *) * (s->nRow + 1));
    for (r = 0; r < s->nRow; r++) {
        for (i = 0; i < n && strcmp(seen[i], cell(s, r, col)) != 0; i++)
            ;
        if (i == n) {
            seen[n] = cell(s, r, col);
            if (counts) counts[n] = 0;
            n++;
        }
        if (counts) counts[i]++;
    }
    if (colStrs) joinInto(colStrs, (char **)seen, n);
    free(seen);
    return n;
}

int getColStringsNum(char *binFileName, int ds, int col)
{
    dataSheet *s = use(binFileName, ds);
    int n = distinct(s, col, NULL, NULL);
    done(s, ds);
    return n;
}

int getColStrings(char *binFileName, int ds, int col, char *colStrs)
{
    dataSheet *s = use(binFileName, ds);
    int n = distinct(s, col, colStrs, NULL);
    done(s, ds);
    return n;
}

int getColStringsAndCount(char *binFileName, int ds, int col, char *colStrs, int *colStrsCount)
{
    dataSheet *s = use(binFileName, ds);
    int n = distinct(s, col, colStrs, colStrsCount);
    done(s, ds);
    return n;
}

/* A column's value in every row, as whole numbers or as doubles; the number of rows. */
static int column(char *binFileName, int ds, int col, int *asLong, double *asDouble)
{
    dataSheet *s = use(binFileName, ds);
    int r, n = validCol(s, col) ? s->nRow : 0;
    for (r = 0; r < n; r++) {
        if (asLong) asLong[r] = (int)cellDouble(s, r, col);
        if (asDouble) asDouble[r] = cellDouble(s, r, col);
    }
    done(s, ds);
    return n;
}

int getColLong(char *binFileName, int ds, int col, int *colLong)
{
    return column(binFileName, ds, col, colLong, NULL);
}

int getColDouble(char *binFileName, int ds, int col, double *colDouble)
{
    return column(binFileName, ds, col, NULL, colDouble);
}

int getOneRow(char *binFileName, int ds, int row, int *lData, double *dData, char *sData)
{
    dataSheet *s = use(binFileName, ds);
    int c, n = validCell(s, row, 0) ? s->nCol : 0;
    for (c = 0; c < n; c++) {
        dData[c] = cellDouble(s, row, c);
        lData[c] = (int)dData[c];
    }
    if (n) joinInto(sData, s->rows[row], n);
    done(s, ds);
    return n;
}

int getOneCell(char *binFileName, int ds, int row, int col, short *cellType, int *lData, double *dData, char *sData)
{
    dataSheet *s = use(binFileName, ds);
    int ok = validCell(s, row, col);
    if (ok) {
        cellType[0] = s->types[col];
        dData[0] = cellDouble(s, row, col);
        lData[0] = (int)dData[0];
        strcpy(sData, cell(s, row, col));
    }
    done(s, ds);
    return ok;
}

int getOneCellDV(int ds, int row, int col, char *sData, char *sFormat)
{
    dataSheet *s = loaded(ds);
    if (!validCell(s, row, col)) return 0;
    formatCell(sData, 1024, s, row, col, sFormat);
    return 1;
}

/* min, max and mean of a number column; 0 on success. */
static int bounds(int ds, int col, double *minValue, double *maxValue, double *mean)
{
    dataSheet *s = loaded(ds);
    double v, sum = 0;
    int r;
    if (!validCol(s, col) || s->types[col] == 3 || s->nRow == 0) return -1;
    *minValue = *maxValue = cellDouble(s, 0, col);
    for (r = 0; r < s->nRow; r++) {
        v = cellDouble(s, r, col);
        if (v < *minValue) *minValue = v;
        if (v > *maxValue) *maxValue = v;
        sum += v;
    }
    *mean = sum / s->nRow;
    return 0;
}

int getBoundOfCol(int ds, int col, double *dData)
{
    double mean;
    return bounds(ds, col, &dData[1], &dData[0], &mean);
}

int getBoundOfColAndMean(int ds, int col, double *dData)
{
    return bounds(ds, col, &dData[0], &dData[1], &dData[2]);
}

static int bin(double v, double lo, double hi, int n)
{
    int i = hi > lo ? (int)((v - lo) / (hi - lo) * n) : 0;
    return i < n ? i : n - 1;
}

/* An n1 by n2 grid (x outer) over the ranges of xcol and ycol: the mean zcol of each cell's rows. */
int get_col_2ddata(int ds, int xcol, int ycol, int zcol, int n1, int n2, double *data)
{
    dataSheet *s = loaded(ds);
    double xmin, xmax, ymin, ymax, mean;
    int *count, r, i;
    if (n1 <= 0 || n2 <= 0 || bounds(ds, xcol, &xmin, &xmax, &mean) || bounds(ds, ycol, &ymin, &ymax, &mean) || !validCol(s, zcol))
        return -1;
    count = calloc(n1 * n2, sizeof(int));
    for (i = 0; i < n1 * n2; i++) data[i] = 0;
    for (r = 0; r < s->nRow; r++) {
        i = bin(cellDouble(s, r, xcol), xmin, xmax, n1) * n2 + bin(cellDouble(s, r, ycol), ymin, ymax, n2);
        data[i] += cellDouble(s, r, zcol);
        count[i]++;
    }
    for (i = 0; i < n1 * n2; i++)
        if (count[i]) data[i] /= count[i];
    free(count);
    return 0;
}

int read_from_binary_file(char *binFileName)
{
    return addSheet(readSheet(binFileName, 0));
}

int readBinaryDV(char *binFileName)
{
    return read_from_binary_file(binFileName);
}

int write_to_binary_file(int ds, char *binFileName)
{
    return writeVdt(loaded(ds), binFileName, NULL, NULL);
}

int write_to_text_file(int ds, char *txtFileName, char *dformat)
{
    return writeText(loaded(ds), txtFileName, dformat);
}

int delete_ds(int ds)
{
    if (loaded(ds) == NULL) return -1;
    freeSheet(sheets[ds - 1]);
    sheets[ds - 1] = NULL;
    return 0;
}

static int isNumber(const char *text, int whole)
{
    char *end;
    if (*text == 0) return 0;
    if (whole) strtol(text, &end, 10);
    else strtod(text, &end);
    return *end == 0;
}

/* A CSV with a title line into a .vdt; atr holds the type codes, else each column's type is inferred. */
int copyCsvToVdt(char *csvFile, char *atr, char *vdtFile)
{
    dataSheet *s = readSheet(csvFile, 1);
    char *copy;
    int c, r, ret;
    if (s == NULL) return -1;
    if (atr != NULL && *atr) {
        copy = strdup(atr);
        setTypes(s, copy);
        free(copy);
    } else {
        for (c = 0; c < s->nCol; c++) {
            s->types[c] = 1;
            for (r = 0; r < s->nRow; r++) {
                if (s->types[c] == 1 && !isNumber(cell(s, r, c), 1)) s->types[c] = 2;
                if (s->types[c] == 2 && !isNumber(cell(s, r, c), 0)) s->types[c] = 3;
            }
        }
    }
    ret = writeVdt(s, vdtFile, NULL, NULL);
    freeSheet(s);
    return ret;
}

/* sel: nRow flags (1 keep, 0 drop) joined by commas; the kept rows go to resultFile as a .vdt. */
int rowSelection(char *binFileName, int ds, int nRow, char *sel, char *resultFile)
{
    dataSheet *s = use(binFileName, ds);
    char *copy = strdup(sel), **f, *keep;
    int r, n, ret = -1;
    f = split(copy, ',', nRow, &n);
    if (s != NULL) {
        keep = calloc(s->nRow + 1, 1);
        for (r = 0; r < s->nRow && r < nRow; r++) keep[r] = atoi(f[r]) == 1;
        ret = writeVdt(s, resultFile, keep, NULL);
        free(keep);
    }
    free(f);
    free(copy);
    done(s, ds);
    return ret;
}

int setEnvVariable(char *strArg1, char *strArg2)
{
    return setenv(strArg1, strArg2, 1);
}

void set_max_work_memory_size(int mSize)
{
    maxWorkMemory = mSize;
}

int loadDsSelOneRow(char *srcVdt, int memory_size, char *rootDir)
{
    return read_from_binary_file(srcVdt);
}

int deleteDsSelOneRow(int srcDs)
{
    return delete_ds(srcDs);
}

int getDsNRowSelOneRow(int srcDs)
{
    dataSheet *s = loaded(srcDs);
    return s ? s->nRow : -1;
}

/* One row of the data sheet written to targetVdt as a one-row .vdt. */
int selectOneRow(int srcDs, char *srcVdt, char *targetVdt, int row, int memory_size, char *rootDir)
{
    dataSheet *s = use(srcVdt, srcDs);
    char *keep;
    int ret = -1;
    if (validCell(s, row, 0)) {
        keep = calloc(s->nRow, 1);
        keep[row] = 1;
        ret = writeVdt(s, targetVdt, keep, NULL);
        free(keep);
    }
    done(s, srcDs);
    return ret;
}

/* srcVdt copied to targetVdt with a first column holding iter. */
int addRowNumber(char *srcVdt, char *targetVdt, int iter, int memory_size, char *rootDir)
{
    dataSheet *s = readSheet(srcVdt, 0);
    char prefix[32];
    int ret;
    snprintf(prefix, sizeof prefix, "%d", iter);
    ret = writeVdt(s, targetVdt, NULL, prefix);
    freeSheet(s);
    return ret;
}

/* defFile names nRow .vdt files, one a line; their rows are gathered into targetVdt. */
int collectResultSelOneRow(char *defFile, int nRow, char *targetVdt, int memory_size, char *rootDir)
{
    FILE *def = fopen(defFile, "r"), *out = NULL;
    dataSheet *s;
    char *name;
    int i, r, ret = -1;
    if (def == NULL) return -1;
    for (i = 0; i < nRow && (name = readLine(def)) != NULL; i++) {
        s = readSheet(name, 0);
        free(name);
        if (s == NULL) break;
        if (out == NULL && (out = fopen(targetVdt, "w")) != NULL) writeHeader(out, s, NULL);
        for (r = 0; out != NULL && r < s->nRow; r++) writeRow(out, s, r, NULL);
        freeSheet(s);
    }
    if (out != NULL) {
        ret = i == nRow ? 0 : -1;
        fclose(out);
    }
    fclose(def);
    return ret;
}
