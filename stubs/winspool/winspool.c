/*
 * Stand-in for the Windows spooler's printer list: winspool.drv's EnumPrintersA, with kernel32's
 * lstrlenA and lstrcpyA, which Linux lacks. TorneRen.exe.config maps both libraries here.
 * The printers are the subfolders of the folder named by the environment variable PRINTER_SPOOL,
 * sorted by name. TorneRen keeps pointers in 32-bit integers, so a level-4 entry (three Int32:
 * name, server, attributes) holds a small handle to a name kept here, not an address; this
 * library's own lstrlenA and lstrcpyA resolve that handle.
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static char **printer_names;
static int printer_count;

static int compare_names(const void *a, const void *b)
{
    return strcmp(*(char *const *)a, *(char *const *)b);
}

static void load_printers(void)
{
    const char *spool = getenv("PRINTER_SPOOL");
    DIR *dir;
    struct dirent *entry;
    char path[4096];
    struct stat info;

    while (printer_count > 0)
        free(printer_names[--printer_count]);
    if (spool == NULL || (dir = opendir(spool)) == NULL)
        return;
    while ((entry = readdir(dir)) != NULL) {
        if (entry->d_name[0] == '.')
            continue;
        snprintf(path, sizeof path, "%s/%s", spool, entry->d_name);
        if (stat(path, &info) != 0 || !S_ISDIR(info.st_mode))
            continue;
        printer_names = realloc(printer_names, (printer_count + 1) * sizeof *printer_names);
        printer_names[printer_count++] = strdup(entry->d_name);
    }
    closedir(dir);
    qsort(printer_names, printer_count, sizeof *printer_names, compare_names);
}

static const char *resolve(int32_t handle)
{
    return handle >= 1 && handle <= printer_count ? printer_names[handle - 1] : "";
}

int32_t EnumPrintersA(int32_t flags, const char *name, int32_t level, int32_t *buffer,
                      int32_t buffer_size, int32_t *needed, int32_t *returned)
{
    int i;

    (void)flags;
    (void)name;
    (void)level;
    load_printers();
    *needed = printer_count * 3 * (int32_t)sizeof(int32_t);
    *returned = 0;
    if (buffer_size < *needed)
        return 0;
    for (i = 0; i < printer_count; i++) {
        buffer[i * 3] = i + 1;
        buffer[i * 3 + 1] = 0;
        buffer[i * 3 + 2] = 0;
    }
    *returned = printer_count;
    return 1;
}

int32_t lstrlenA(int32_t handle)
{
    return (int32_t)strlen(resolve(handle));
}

int32_t lstrcpyA(char *destination, int32_t handle)
{
    strcpy(destination, resolve(handle));
    return handle;
}
