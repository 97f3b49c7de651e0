/* Stand-in for Windows' gdi32 AddFontResourceW, for Mono on Linux: the path goes to fontconfig's
 * FcConfigAppFontAddFile, which makes the font available to this process as AddFontResource does
 * for the session. Returns non-zero with errno 0 on success, 0 with errno telling why on failure.
 * Build: cc -shared -fPIC -o libgdi32.so gdi32.c -lfontconfig */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <sys/stat.h>
#include <fontconfig/fontconfig.h>

int AddFontResourceW(const uint16_t *path)
{
    size_t length = 0, out = 0;
    while (path[length])
        length++;
    char *utf8 = malloc(length * 3 + 1);
    if (!utf8) {
        errno = ENOMEM;
        return 0;
    }
    for (size_t i = 0; i < length; i++) {
        uint32_t c = path[i];
        if (c >= 0xD800 && c < 0xDC00 && path[i + 1] >= 0xDC00 && path[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (path[++i] - 0xDC00);
        if (c == '\\') /* Windows takes both separators */
            c = '/';
        if (c < 0x80) {
            utf8[out++] = (char)c;
        } else if (c < 0x800) {
            utf8[out++] = (char)(0xC0 | (c >> 6));
            utf8[out++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            utf8[out++] = (char)(0xE0 | (c >> 12));
            utf8[out++] = (char)(0x80 | ((c >> 6) & 0x3F));
            utf8[out++] = (char)(0x80 | (c & 0x3F));
        } else {
            utf8[out++] = (char)(0xF0 | (c >> 18));
            utf8[out++] = (char)(0x80 | ((c >> 12) & 0x3F));
            utf8[out++] = (char)(0x80 | ((c >> 6) & 0x3F));
            utf8[out++] = (char)(0x80 | (c & 0x3F));
        }
    }
    utf8[out] = '\0';

    struct stat info;
    int added = 0, error = 0;
    if (stat(utf8, &info) != 0)
        error = errno; /* ENOENT for a missing file */
    else if (FcConfigAppFontAddFile(NULL, (const FcChar8 *)utf8))
        added = 1;
    else
        error = EINVAL; /* not a font fontconfig can read */
    free(utf8);
    errno = error;
    return added;
}
