/*
 * Stand-in for shell32.dll: ShellExecuteA, the one call that AltaTor.Quotes.Support.Misc makes,
 * built as libshell32.so for Mono. The "open" verb starts an executable file without waiting for
 * it; there are no file associations here, so any other file cannot be started.
 */
#include <spawn.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define SE_ERR_NOASSOC 31
#define STARTED 42

extern char **environ;

int ShellExecuteA(int hwnd, const char *lpOperation, const char *lpFile, const char *lpParameters,
                  const char *lpDirectory, int nShowCmd)
{
    char *file, *p;
    char *argv[3] = {NULL, NULL, NULL};
    struct stat st;
    pid_t pid;
    int result = STARTED;
    (void)hwnd;
    (void)lpDirectory;
    (void)nShowCmd;
    if (!lpFile) return ERROR_FILE_NOT_FOUND;
    /* The caller's paths are Windows paths. */
    file = strdup(lpFile);
    for (p = file; *p; p++)
        if (*p == '\\') *p = '/';
    argv[0] = file;
    if (lpParameters && *lpParameters) argv[1] = (char *)lpParameters;
    if (stat(file, &st) != 0) result = ERROR_FILE_NOT_FOUND;
    else if ((lpOperation && *lpOperation && strcmp(lpOperation, "open") != 0) || !S_ISREG(st.st_mode)
             || access(file, X_OK) != 0 || posix_spawn(&pid, file, NULL, NULL, argv, environ) != 0)
        result = SE_ERR_NOASSOC;
    free(file);
    return result;
}
