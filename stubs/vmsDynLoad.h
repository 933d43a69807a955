/* Shared declarations of the vmsDynLoad stand-in. */
#ifndef VMSDYNLOAD_H
#define VMSDYNLOAD_H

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
#endif
