/* Stand-in for ShellWrap.dll. dllShellRun runs cmd with /bin/sh, its output appended to the log
   file pubArea; the child is stopped when stopFileForChildProc appears. It returns the command's
   exit code, -1 where it could not run or was stopped. dllShellRunStdio does the same with
   standard input read from stdIn and standard output written to stdOut. doExportFile turns a text
   file with a title line into a .vdt, as copyCsvToVdt does with no types given. */
#include <fcntl.h>
#include <signal.h>
#include <unistd.h>
#include <sys/wait.h>
#include "vmsDynLoad.h"

static long run(const char *cmd, const char *log, const char *stopFile, const char *in, const char *out)
{
    int status, fd;
    pid_t pid = fork();
    if (pid < 0) return -1;
    if (pid == 0) {
        setpgid(0, 0);
        if (in && (fd = open(in, O_RDONLY)) >= 0) dup2(fd, 0);
        if ((fd = open(log, O_WRONLY | O_CREAT | O_APPEND, 0644)) >= 0) {
            dup2(fd, 1);
            dup2(fd, 2);
        }
        if (out && (fd = open(out, O_WRONLY | O_CREAT | O_TRUNC, 0644)) >= 0) dup2(fd, 1);
        execl("/bin/sh", "sh", "-c", cmd, (char *)NULL);
        _exit(127);
    }
    setpgid(pid, pid);
    while (waitpid(pid, &status, WNOHANG) == 0) {
        if (*stopFile && access(stopFile, F_OK) == 0) {
            kill(-pid, SIGKILL);
            waitpid(pid, &status, 0);
            return -1;
        }
        usleep(100000);
    }
    return WIFEXITED(status) ? WEXITSTATUS(status) : -1;
}

long dllShellRun(char *cmd, char *pubArea, char *stopFileForChildProc)
{
    return run(cmd, pubArea, stopFileForChildProc, NULL, NULL);
}

long dllShellRunStdio(char *cmd, char *pubArea, char *stopFileForChildProc, char *stdIn, char *stdOut)
{
    return run(cmd, pubArea, stopFileForChildProc, stdIn, stdOut);
}

void doExportFile(char *inputTxtFile, char *outputVdtFile, char *rootDir, char *rootCmdDir, long memory_size)
{
    copyCsvToVdt(inputTxtFile, "", outputVdtFile);
}
