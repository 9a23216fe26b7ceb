/* Stand-in for unlha32.dll (Windows LZH archiver DLL, not available here): the four functions
 * src/unlha.vb imports, built as libunlha32.so; the decoding is done by Debian's liblhasa. */
#define _GNU_SOURCE
#include <ctype.h>
#include <fnmatch.h>
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <lhasa.h>

#define UNLHA_VERSION 100
#define ERR_COMMAND 1     /* command line not understood */
#define ERR_ARCHIVE 2     /* archive can't be opened or holds no valid header */
#define ERR_EXTRACT 3     /* a file could not be written or failed its CRC */

static volatile int running = 0;

/* Windows paths may arrive with '\'; this side only knows '/'. */
static void slashes(char *s)
{
    for (; *s; s++)
        if (*s == '\\')
            *s = '/';
}

static void make_dirs(const char *path)
{
    char buf[4096];
    snprintf(buf, sizeof buf, "%s", path);
    for (char *p = buf + 1; *p; p++) {
        if (*p == '/') {
            *p = 0;
            mkdir(buf, 0755);
            *p = '/';
        }
    }
    mkdir(buf, 0755);
}

/* liblhasa turns the all-capital names of MS-DOS style headers to lower case, while unlha32
 * writes names as stored: the capital spelling is taken when the raw header holds it. */
static const char *stored(LHAFileHeader *h, const char *name, char *buf, size_t size)
{
    size_t len = strlen(name);
    if (len == 0 || len >= size)
        return name;
    for (size_t i = 0; i <= len; i++)
        buf[i] = (char)toupper((unsigned char)name[i]);
    return memmem(h->raw_data, h->raw_data_len, buf, len) != NULL ? buf : name;
}

/* Names are stored in Shift-JIS, which Windows writes under its Japanese names: this side's names
 * are UTF-8. Plain ASCII names are kept as they are (in Shift-JIS 0x5C would read as a yen sign). */
static const char *utf8(const char *name, char *buf, size_t size)
{
    const char *p = name;
    while (*p && (unsigned char)*p < 0x80)
        p++;
    if (!*p)
        return name;
    iconv_t cd = iconv_open("UTF-8", "CP932");
    if (cd == (iconv_t)-1)
        return name;
    char *in = (char *)name, *out = buf;
    size_t inleft = strlen(name), outleft = size - 1;
    size_t rc = iconv(cd, &in, &inleft, &out, &outleft);
    iconv_close(cd);
    if (rc == (size_t)-1)
        return name;
    *out = 0;
    return buf;
}

unsigned short UnlhaGetVersion(void)
{
    return UNLHA_VERSION;
}

int UnlhaGetRunning(void)
{
    return running;
}

/* Non-zero when the file is an LZH archive whose first header can be read. */
int UnlhaCheckArchive(const char *szFileName, int iMode)
{
    (void)iMode;
    char *name = strdup(szFileName);
    slashes(name);
    LHAInputStream *stream = lha_input_stream_from(name);
    free(name);
    if (stream == NULL)
        return 0;
    LHAReader *reader = lha_reader_new(stream);
    int ok = reader != NULL && lha_reader_next_file(reader) != NULL;
    if (reader != NULL)
        lha_reader_free(reader);
    lha_input_stream_free(stream);
    return ok;
}

/* Splits the command line into words; double quotes group words with spaces. */
static int split(char *line, char **words, int max)
{
    int n = 0;
    char *p = line;
    while (*p && n < max) {
        while (*p == ' ')
            p++;
        if (!*p)
            break;
        char *out = p;
        words[n++] = p;
        int quoted = 0;
        while (*p && (quoted || *p != ' ')) {
            if (*p == '"')
                quoted = !quoted;
            else
                *out++ = *p;
            p++;
        }
        if (*p)
            p++;
        *out = 0;
    }
    return n;
}

static int extract(const char *archive, const char *dir, char **patterns, int npatterns)
{
    LHAInputStream *stream = lha_input_stream_from((char *)archive);
    if (stream == NULL)
        return ERR_ARCHIVE;
    LHAReader *reader = lha_reader_new(stream);
    if (reader == NULL) {
        lha_input_stream_free(stream);
        return ERR_ARCHIVE;
    }
    int rc = 0, files = 0;
    LHAFileHeader *h;
    while ((h = lha_reader_next_file(reader)) != NULL) {
        files++;
        char target[4096], name[1024], path[4096], file[1024];
        snprintf(target, sizeof target, "%s/%s", dir, h->path ? utf8(h->path, path, sizeof path) : "");
        if (h->filename == NULL) {  /* a directory entry */
            make_dirs(target);
            continue;
        }
        const char *stored_name = utf8(stored(h, h->filename, name, sizeof name), file, sizeof file);
        int wanted = npatterns == 0;
        for (int i = 0; i < npatterns && !wanted; i++)
            wanted = fnmatch(patterns[i], stored_name, FNM_CASEFOLD) == 0;
        if (!wanted)
            continue;
        make_dirs(target);
        size_t len = strlen(target);
        snprintf(target + len, sizeof target - len, "%s%s",
                 len > 0 && target[len - 1] == '/' ? "" : "/",
                 stored_name);
        if (!lha_reader_extract(reader, target, NULL, NULL))
            rc = ERR_EXTRACT;
    }
    if (files == 0)
        rc = ERR_ARCHIVE;
    lha_reader_free(reader);
    lha_input_stream_free(stream);
    return rc;
}

/* Command line: x [-switches] <archive> <dir>\ [patterns...]; returns 0 on success. */
int Unlha(int hwnd, const char *szCmdLine, char *szOutput, int dwSize)
{
    (void)hwnd;
    if (szOutput != NULL && dwSize > 0)
        szOutput[0] = 0;
    if (szCmdLine == NULL)
        return ERR_COMMAND;
    char *line = strdup(szCmdLine);
    slashes(line);
    char *words[64];
    int n = split(line, words, 64), i = 0;
    int rc = ERR_COMMAND;
    if (n > 0 && strcmp(words[0], "x") == 0) {
        for (i = 1; i < n && words[i][0] == '-'; i++)
            ;
        if (n - i >= 2) {
            running = 1;
            rc = extract(words[i], words[i + 1], words + i + 2, n - i - 2);
            running = 0;
        }
    }
    free(line);
    return rc;
}
