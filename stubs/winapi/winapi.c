/* Stand-in for the Windows DLLs advapi32 and userenv.dll, which can't be had here: the five
   functions that MonitorService.ProcessAsUser declares, built as libadvapi32.so and libuserenv.so.
   Tokens and environment blocks are handed on as they are given; CreateProcessAsUser really starts
   the command line through /bin/sh. */
#include <errno.h>
#include <stdint.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

typedef struct {
    void *hProcess;
    void *hThread;
    uint32_t dwProcessId;
    uint32_t dwThreadId;
} PROCESS_INFORMATION;

/* The token is the process handle it is taken from. */
int OpenProcessToken(void *processHandle, int desiredAccess, void **tokenHandle)
{
    *tokenHandle = processHandle;
    return 1;
}

int DuplicateTokenEx(void *existingToken, uint32_t desiredAccess, void *threadAttributes,
                     int impersonationLevel, int tokenType, void **newToken)
{
    *newToken = existingToken;
    return 1;
}

/* The block is this program's own environment; there is nothing to free. */
int CreateEnvironmentBlock(char ***environment, void *token, int inherit)
{
    *environment = environ;
    return 1;
}

int DestroyEnvironmentBlock(char **environment)
{
    return 1;
}

/* The command line runs through /bin/sh in a session of its own. The child in between exits at
   once, so the started process is handed to init and leaves no zombie behind. */
int CreateProcessAsUser(void *token, const char *applicationName, const char *commandLine,
                        void *processAttributes, void *threadAttributes, int inheritHandles,
                        int creationFlags, char **environment, const char *currentDirectory,
                        void *startupInfo, PROCESS_INFORMATION *processInformation)
{
    int fds[2];
    pid_t started = -1, child;

    if (pipe(fds) != 0)
        return 0;
    child = fork();
    if (child == 0) {
        setsid();
        started = fork();
        if (started == 0) {
            char *argv[] = { "sh", "-c", (char *)commandLine, 0 };
            close(fds[0]);
            close(fds[1]);
            if (currentDirectory)
                chdir(currentDirectory);
            execve("/bin/sh", argv, environment ? environment : environ);
            _exit(127);
        }
        write(fds[1], &started, sizeof started);
        _exit(0);
    }
    close(fds[1]);
    if (child > 0) {
        read(fds[0], &started, sizeof started);
        while (waitpid(child, 0, 0) < 0 && errno == EINTR)
            ;
    }
    close(fds[0]);
    if (started <= 0)
        return 0;
    processInformation->hProcess = (void *)(intptr_t)started;
    processInformation->hThread = 0;
    processInformation->dwProcessId = started;
    processInformation->dwThreadId = started;
    return 1;
}
