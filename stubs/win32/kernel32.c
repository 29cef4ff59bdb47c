/* Stand-in for the kernel32 calls of mUTF8 (GetACP, MultiByteToWideChar, WideCharToMultiByte),
 * which this machine doesn't have. It converts for real with iconv between UTF-16 and the ANSI
 * code page 1252 (code page 0) or UTF-8 (65001), keeping the Windows contract: an output size of
 * 0 asks for the length needed, an input length of -1 means up to and with the terminator. */
#include <errno.h>
#include <iconv.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define CP_ACP 0
#define CP_UTF8 65001

int GetACP(void)
{
    return 1252;
}

/* Converts inLen bytes between UTF-16LE and the code page, to UTF-16 when toWide is set. Writes
 * into out when outSize is not 0, else only measures. Returns the bytes written or needed, or 0
 * for an unknown code page or an output too small. What can't be converted is replaced as
 * Windows does: a byte of 1252 without a character by its own code point, a character 1252
 * lacks by '?', anything UTF-8 can't take by U+FFFD. */
static size_t convert(int codePage, int toWide, const char *in, size_t inLen, char *out, size_t outSize)
{
    int utf8 = codePage == CP_UTF8;
    if (!utf8 && codePage != CP_ACP && codePage != 1252)
        return 0;
    iconv_t cd = toWide ? iconv_open("UTF-16LE", utf8 ? "UTF-8" : "CP1252") : iconv_open(utf8 ? "UTF-8" : "CP1252", "UTF-16LE");
    size_t size = inLen * 3 + 4, inLeft = inLen, outLeft = size;
    char *buffer = malloc(size), *inp = (char *)in, *outp = buffer;
    while (iconv(cd, &inp, &inLeft, &outp, &outLeft) == (size_t)-1 && (errno == EILSEQ || errno == EINVAL))
    {
        unsigned char replacement[3];
        size_t length, skip;
        if (toWide)
        {
            replacement[0] = utf8 ? 0xFD : (unsigned char)inp[0];
            replacement[1] = utf8 ? 0xFF : 0;
            length = 2;
            skip = 1;
        }
        else
        {
            unsigned unit = (unsigned char)inp[0] | (inLeft > 1 ? (unsigned char)inp[1] << 8 : 0);
            if (utf8)
            {
                memcpy(replacement, "\xEF\xBF\xBD", 3);
                length = 3;
            }
            else
            {
                replacement[0] = unit < 0x100 ? unit : '?';
                length = 1;
            }
            skip = inLeft > 1 ? 2 : 1;
        }
        memcpy(outp, replacement, length);
        outp += length;
        outLeft -= length;
        inp += skip;
        inLeft -= skip;
    }
    iconv_close(cd);
    size_t produced = size - outLeft;
    if (outSize != 0)
    {
        if (produced > outSize)
            produced = 0;
        else
            memcpy(out, buffer, produced);
    }
    free(buffer);
    return produced;
}

int MultiByteToWideChar(int codePage, int flags, const char *multiByte, int multiByteLength, uint16_t *wide, int wideLength)
{
    size_t inLen = multiByteLength == -1 ? strlen(multiByte) + 1 : (size_t)multiByteLength;
    return (int)(convert(codePage, 1, multiByte, inLen, (char *)wide, (size_t)wideLength * 2) / 2);
}

int WideCharToMultiByte(int codePage, int flags, const uint16_t *wide, int wideLength, char *multiByte, int multiByteLength, int defaultChar, int usedDefaultChar)
{
    size_t inLen = (size_t)wideLength;
    if (wideLength == -1)
        for (inLen = 1; wide[inLen - 1] != 0; inLen++)
            ;
    return (int)convert(codePage, 0, (const char *)wide, inLen * 2, multiByte, (size_t)multiByteLength);
}
