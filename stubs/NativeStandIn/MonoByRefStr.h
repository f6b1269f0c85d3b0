/*
 * Shared by the native stand-ins (MD5.c, GrandZip.c); stands in for nothing itself.
 *
 * Visual Basic passes a Declare's ByVal String by reference (VBByRefStr), so the callee may
 * write into it. Mono hands it over in UTF-8 and, on return, reads the string back from as many
 * bytes of that buffer as the string has characters, throwing ArgumentException ("Partial byte
 * sequence") where that cuts a character in two (as in a path that ends in a Chinese file
 * name). keep_whole_chars() fills such a buffer with NULs from the end of the last
 * character that lies wholly within that count, so the read-back is a whole-character start of
 * the name. The callers don't use the names after the call.
 */
#include <string.h>

static void keep_whole_chars(char *s)
{
    size_t units = 0, i, n, cut = 0;
    unsigned char c;

    for (i = 0; s[i]; i++) {
        c = (unsigned char)s[i];
        if ((c & 0xC0) != 0x80) units += c >= 0xF0 ? 2 : 1;
    }
    if (i <= units) return;
    for (i = 0; s[i]; i += n) {
        c = (unsigned char)s[i];
        n = c < 0x80 ? 1 : c >= 0xF0 ? 4 : c >= 0xE0 ? 3 : 2;
        if (i + n > units) break;
        cut = i + n;
    }
    memset(s + cut, 0, units - cut);
}
