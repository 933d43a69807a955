/* Stand-in for matlabWrap.dll (MATLAB itself can't be had). matLabMakeImportMFile writes
   matLabMFile, an M-file that sets the variable matLabObjName to the data of vdtFile: a matrix,
   or a cell array where a column holds text. matLabMakeExportMFile writes seedFileName.m, which
   writes each result output1 ... outputN to its own file seedFileName_1.csv ... seedFileName_N.csv. */
#include "vmsDynLoad.h"

void matLabMakeImportMFile(char *vdtFile, char *matLabObjName, char *matLabMFile, char *rootDir, long memory_size)
{
    dataSheet *s = readSheet(vdtFile, 0);
    FILE *fp;
    int r, c, text = 0;
    if (s == NULL) return;
    for (c = 0; c < s->nCol; c++) text |= s->types[c] == 3;
    if ((fp = fopen(matLabMFile, "w")) != NULL) {
        fprintf(fp, "%s = %c", matLabObjName, text ? '{' : '[');
        for (r = 0; r < s->nRow; r++)
            for (c = 0; c < s->nCol; c++)
                fprintf(fp, s->types[c] == 3 ? "'%s'%s" : "%s%s", s->rows[r][c],
                        c < s->nCol - 1 ? ", " : r < s->nRow - 1 ? "; " : "");
        fprintf(fp, "%c;\n", text ? '}' : ']');
        fclose(fp);
    }
    freeSheet(s);
}

void matLabMakeExportMFile(long nOutput, char *seedFileName, char *rootDir, char *rootCmdDir, long memory_size)
{
    char name[4096];
    FILE *fp;
    long i;
    snprintf(name, sizeof name, "%s.m", seedFileName);
    if ((fp = fopen(name, "w")) == NULL) return;
    for (i = 1; i <= nOutput; i++) fprintf(fp, "csvwrite('%s_%ld.csv', output%ld);\n", seedFileName, i, i);
    fclose(fp);
}
