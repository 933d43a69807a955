/* Shared declarations of the vmsDynLoad stand-in, used by the other stand-ins too. */
#ifndef VMSDYNLOAD_H
#define VMSDYNLOAD_H
#include <stdio.h>

/* modForDLL's dllArgument: the function to call and the length of each argument list. */
typedef struct {
    char *funName;
    char *dllPath;
    short nInt;
    short nDbl;
    short nlng;
} dllArgument;

typedef int (*dllFunction)(dllArgument *, short *, double *, int *, char *, char *, char *,
                           char *, char *, char *, int, int, int);

/* A data sheet in memory: every cell kept as its text. Column types: 1 whole number,
   2 real number, 3 text. */
typedef struct {
    char *version;
    int nCol, nRow;
    short *types;
    char **titles;
    char ***rows;
} dataSheet;

char *readLine(FILE *fp);
char **split(char *line, char sep, int want, int *count);
void joinInto(char *out, char **fields, int n);
dataSheet *readSheet(const char *file, int isCsv);
int copyCsvToVdt(char *csvFile, char *atr, char *vdtFile);
void freeSheet(dataSheet *s);
int writeText(dataSheet *s, const char *file, const char *format);
#endif
