/* Stand-in for sasWrap.dll (SAS itself can't be had). sasImportCmd writes the data of vdtFile to
   csvFile (a title line, then the rows) and writes sasImportCmdFile, a SAS program that imports
   csvFile into the data set sasObjName. sasExportCmd turns csvFile, which SAS exported from
   sasObjName, into vdtFile. */
#include "vmsDynLoad.h"

void sasImportCmd(char *vdtFile, char *csvFile, char *sasObjName, char *sasImportCmdFile, char *rootDir, long memory_size)
{
    dataSheet *s = readSheet(vdtFile, 0);
    FILE *fp;
    if (s == NULL) return;
    writeText(s, csvFile, "");
    freeSheet(s);
    if ((fp = fopen(sasImportCmdFile, "w")) == NULL) return;
    fprintf(fp, "PROC IMPORT DATAFILE=\"%s\" OUT=%s DBMS=CSV REPLACE;\n    GETNAMES=YES;\nRUN;\n", csvFile, sasObjName);
    fclose(fp);
}

void sasExportCmd(char *vdtFile, char *csvFile, char *sasObjName, char *rootDir, long memory_size)
{
    copyCsvToVdt(csvFile, "", vdtFile);
}
