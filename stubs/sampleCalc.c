/* Stand-in computation module (the product's analysis DLLs can't be had), called through
   vmsDynLoadDll. sampleCalc turns each argument list into its running sums, writes the
   totals to resultFileName and returns the number of arguments. */
#include <stdio.h>
#include "vmsDynLoad.h"

int sampleCalc(dllArgument *lps, short *intArgs, double *dblArgs, int *lngArgs,
               char *strArg1, char *strArg2, char *statusFileName, char *resultFileName,
               char *stopFileName, char *sysOptionFilePath, int hwndMsg, int hwndCtl, int memorySize)
{
    int i;
    FILE *fp;
    for (i = 1; i < lps->nInt; i++) intArgs[i] += intArgs[i - 1];
    for (i = 1; i < lps->nDbl; i++) dblArgs[i] += dblArgs[i - 1];
    for (i = 1; i < lps->nlng; i++) lngArgs[i] += lngArgs[i - 1];
    fp = fopen(resultFileName, "w");
    if (fp == NULL) return -1;
    fprintf(fp, "%s\n%s\n%d\n%g\n%d\n", strArg1, strArg2,
            lps->nInt ? intArgs[lps->nInt - 1] : 0, lps->nDbl ? dblArgs[lps->nDbl - 1] : 0.0,
            lps->nlng ? lngArgs[lps->nlng - 1] : 0);
    fclose(fp);
    return lps->nInt + lps->nDbl + lps->nlng;
}
