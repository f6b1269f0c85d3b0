/*
 * Stands in for GrandZip.dll, the native Windows library that p8Grand's frmNGAcctBak declares
 * (lzw15_Decompress Lib "GrandZip.dll") to unpack the tables (*.tx_) of a ZWDATA*.VAL backup.
 *
 * lzw15_Decompress(packed file, file to write) unpacks an LZW file with codes of up to 15 bits
 * in the layout `compress -b 15` writes, by handing it to gzip (`gzip -dc`, which reads that
 * layout), and returns the length of the written file, or -1 (the file to write removed) when
 * the packed file can't be unpacked. Mono hands the Declare's Ansi strings over in UTF-8, as it
 * names files; "\" is taken as the folder separator, as on Windows. The names are cut to whole
 * characters on return for Mono's read-back (MonoByRefStr.h).
 * Built by test.sh into bin/GrandZip.dll (an ELF shared object under the DLL's name, which Mono's
 * DllImport finds beside the assembly, or through LD_LIBRARY_PATH=bin for a plug-in that App
 * loads by its backslash path).
 */
#include <errno.h>
#include <fcntl.h>
#include <spawn.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>
#include "MonoByRefStr.h"

extern char **environ;

static char *unix_path(const char *s)
{
    char *path = strdup(s), *p;
    if (path != NULL)
        for (p = path; *p; p++)
            if (*p == '\\') *p = '/';
    return path;
}

int64_t lzw15_Decompress(char *sInFile, char *sOutFile)
{
    char *in = unix_path(sInFile), *out = unix_path(sOutFile);
    char *argv[] = { "gzip", "-dc", "--", in, NULL };
    posix_spawn_file_actions_t fa;
    struct stat st;
    pid_t pid;
    int status = -1;
    int64_t result = -1;

    keep_whole_chars(sInFile);
    keep_whole_chars(sOutFile);

    if (in != NULL && out != NULL) {
        posix_spawn_file_actions_init(&fa);
        posix_spawn_file_actions_addopen(&fa, STDOUT_FILENO, out, O_WRONLY | O_CREAT | O_TRUNC, 0644);
        if (posix_spawnp(&pid, "gzip", &fa, NULL, argv, environ) == 0)
            while (waitpid(pid, &status, 0) < 0 && errno == EINTR)
                ;
        posix_spawn_file_actions_destroy(&fa);
        if (WIFEXITED(status) && WEXITSTATUS(status) == 0 && stat(out, &st) == 0)
            result = st.st_size;
        else
            unlink(out);
    }
    free(in);
    free(out);
    return result;
}
