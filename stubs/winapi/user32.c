/* STAND-IN for user32.dll (Windows): the window calls CAMServer.CAMProductProvider makes, built as
 * libuser32.so. There are no windows here: each running process counts as one visible top-level
 * window whose handle is its pid. */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

typedef int32_t (*WNDENUMPROC)(intptr_t hWnd, intptr_t lParam);

static int process_exists(intptr_t pid)
{
    char path[32];
    if (pid <= 0)
        return 0;
    snprintf(path, sizeof path, "/proc/%ld", (long)pid);
    return access(path, F_OK) == 0;
}

int32_t EnumWindows(WNDENUMPROC enumFunc, intptr_t lParam)
{
    DIR *dir = opendir("/proc");
    struct dirent *entry;
    if (!dir)
        return 0;
    while ((entry = readdir(dir)) != NULL) {
        if (!isdigit((unsigned char)entry->d_name[0]))
            continue;
        if (!enumFunc((intptr_t)atol(entry->d_name), lParam))
            break;
    }
    closedir(dir);
    return 1;
}

/* Returns the "thread" id (the process's main thread has the pid's number), or 0 for no window. */
uint32_t GetWindowThreadProcessId(intptr_t hWnd, uint32_t *processId)
{
    if (!process_exists(hWnd))
        return 0;
    if (processId)
        *processId = (uint32_t)hWnd;
    return (uint32_t)hWnd;
}

int32_t IsWindowVisible(intptr_t hWnd)
{
    return process_exists(hWnd);
}
