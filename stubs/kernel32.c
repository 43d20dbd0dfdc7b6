/*
 * Stand-in for the one kernel32 call OneTwoComm makes (Settings.FillDownloadFileList), built
 * beside the exe as libkernel32.so so that Mono finds it. It answers as Windows does on a volume
 * that keeps no 8.3 names: the short name of a path is the path itself.
 */
#include <string.h>
#include <sys/stat.h>

/* Returns the length needed (with the closing zero) when the buffer is too small, else copies
   the path and returns its length; 0 for a path that does not exist. */
int GetShortPathName(const char *long_path, char *short_path, int buffer_length)
{
    struct stat info;
    int length;

    if (long_path == NULL || stat(long_path, &info) != 0)
        return 0;
    length = (int)strlen(long_path);
    if (short_path == NULL || buffer_length <= length)
        return length + 1;
    memcpy(short_path, long_path, length + 1);
    return length;
}
