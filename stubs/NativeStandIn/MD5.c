/*
 * Stands in for MD5.dll, the native Windows library that p8XmlObject's XmlHelper declares
 * (MD5Cal2 Lib "MD5.dll") for the folder manifest FileData.xml.
 *
 * MD5Cal2(file name, buffer of 32 characters) writes the file's MD5 as 32 lowercase hex digits
 * into the buffer and returns true; false (buffer left as it is) when the file can't be read.
 * The hashing is OpenSSL's libcrypto. Mono hands the Declare's Ansi strings over in UTF-8, as it
 * names files; "\" is taken as the folder separator, as on Windows. The name is cut to whole
 * characters on return for Mono's read-back (MonoByRefStr.h).
 * Built by test.sh into bin/MD5.dll (an ELF shared object under the DLL's name, which Mono's
 * DllImport finds beside the assembly, or through LD_LIBRARY_PATH=bin for a plug-in that App
 * loads by its backslash path).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <openssl/evp.h>
#include "MonoByRefStr.h"

int MD5Cal2(char *sFileName, char *sMD5Value)
{
    char *path = strdup(sFileName), *p;
    unsigned char buf[65536], md[EVP_MAX_MD_SIZE];
    unsigned int len = 0, i;
    size_t n;
    int ok = 0;
    FILE *f;
    EVP_MD_CTX *ctx;

    keep_whole_chars(sFileName);
    if (path == NULL) return 0;
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "rb");
    free(path);
    if (f == NULL) return 0;
    ctx = EVP_MD_CTX_new();
    if (ctx != NULL && EVP_DigestInit_ex(ctx, EVP_md5(), NULL)) {
        ok = 1;
        while (ok && (n = fread(buf, 1, sizeof buf, f)) > 0)
            ok = EVP_DigestUpdate(ctx, buf, n);
        ok = ok && !ferror(f) && EVP_DigestFinal_ex(ctx, md, &len) && len == 16;
    }
    EVP_MD_CTX_free(ctx);
    fclose(f);
    if (!ok) return 0;
    for (i = 0; i < len; i++) {
        sMD5Value[2 * i] = "0123456789abcdef"[md[i] >> 4];
        sMD5Value[2 * i + 1] = "0123456789abcdef"[md[i] & 15];
    }
    return 1;
}
