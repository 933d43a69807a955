/* Stand-in for vmsDynLoad.dll (VmsDynLoad.dll): loads a computation module and calls one of
   its functions. */
#include <dlfcn.h>
#include <stdio.h>
#include "vmsDynLoad.h"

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
