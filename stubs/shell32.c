/* Stand-in for the one member of Windows' shell32.dll that javaCron calls, ShellExecuteA, which
   Linux does not have. It starts lpFile with lpParameters as its arguments (split as a shell would,
   by wordexp, with command substitution refused), in lpDirectory when one is given, and returns
   at once; a detached thread waits for the program so that it leaves no zombie. There are no
   windows here, so nShowCmd is ignored, and so is lpOperation: the program is always started.
   Returns 33 when the program was started, 2 when it was not found, 3 when lpDirectory is not a
   folder, and 0 on any other failure. */
#define _GNU_SOURCE
#include <errno.h>
#include <pthread.h>
#include <spawn.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <wordexp.h>

extern char **environ;

static void *reap(void *pid)
{
    waitpid((pid_t)(long)pid, NULL, 0);
    return NULL;
}

int ShellExecuteA(int hWnd, const char *lpOperation, const char *lpFile,
                  const char *lpParameters, const char *lpDirectory, int nShowCmd)
{
    wordexp_t words = { .we_offs = 1 };
    posix_spawn_file_actions_t actions;
    pthread_attr_t detached;
    pthread_t thread;
    struct stat dir;
    pid_t pid;
    int rc;

    if (lpDirectory && *lpDirectory && (stat(lpDirectory, &dir) != 0 || !S_ISDIR(dir.st_mode)))
        return 3;
    if (wordexp(lpParameters ? lpParameters : "", &words, WRDE_DOOFFS | WRDE_NOCMD) != 0)
        return 0;
    words.we_wordv[0] = (char *)lpFile;
    posix_spawn_file_actions_init(&actions);
    if (lpDirectory && *lpDirectory)
        posix_spawn_file_actions_addchdir_np(&actions, lpDirectory);
    rc = posix_spawnp(&pid, lpFile, &actions, NULL, words.we_wordv, environ);
    posix_spawn_file_actions_destroy(&actions);
    wordfree(&words);
    if (rc != 0)
        return rc == ENOENT ? 2 : 0;
    pthread_attr_init(&detached);
    pthread_attr_setdetachstate(&detached, PTHREAD_CREATE_DETACHED);
    if (pthread_create(&thread, &detached, reap, (void *)(long)pid) != 0)
        waitpid(pid, NULL, 0);
    pthread_attr_destroy(&detached);
    return 33;
}
