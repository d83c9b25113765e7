/*
 * Stand-in for the card-reader vendor's native plugin UniC10_Plugin.dll, which drives a physical
 * card reader and encoder and cannot be had here. It simulates the readers and the card, and
 * exports only the functions that Mada's public members reach. Built with gcc as
 * libUniC10_Plugin.so, which Mono loads for "UniC10_Plugin.dll".
 *
 * The hardware comes from the environment:
 *   UNIC10_READERS  the attached readers as name=port pairs split by ';', e.g. "Desk 1=3;Desk 2=5"
 *   UNIC10_CARD     the text that the card on the reader yields, e.g. "04 A1 B2"; unset: no card
 *
 * Strings both ways are UTF-16; each string handed back is allocated here and released by
 * FreeWideChar.
 */
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef uint16_t wchar16;

static int connected_port = -1; /* port of the connected reader, -1 when none is connected */
static int definition_loaded = 0;

/* Converts n bytes from one encoding to the other into a new string that ends in a NUL. */
static void *convert(const char *to, const char *from, const void *in, size_t n)
{
    size_t left = 2 * n;
    char *out = calloc(1, left + 2), *o = out, *i = (char *)in;
    iconv_t cd = iconv_open(to, from);
    iconv(cd, &i, &n, &o, &left);
    iconv_close(cd);
    return out;
}

/* UTF-16 from the caller to a new UTF-8 string. */
static char *to_utf8(const wchar16 *s)
{
    size_t n = 0;
    while (s[n])
        n++;
    return convert("UTF-8", "UTF-16LE", s, n * sizeof(wchar16));
}

/* UTF-8 to a new UTF-16 string for the caller. */
static wchar16 *to_utf16(const char *s)
{
    return convert("UTF-16LE", "UTF-8", s, strlen(s));
}

/*
 * The port of the first attached reader whose name is name (any reader when name is NULL) and,
 * when port is not 0, whose port is port. -1 when there is none; *known tells whether a reader of
 * that name is attached at all.
 */
static int find_reader(const char *name, int port, int *known)
{
    const char *list = getenv("UNIC10_READERS");
    int found = -1;
    *known = 0;
    if (!list)
        return -1;
    char *copy = strdup(list), *rest = copy, *entry;
    while (found < 0 && (entry = strsep(&rest, ";")) != NULL) {
        char *eq = strrchr(entry, '=');
        if (!eq)
            continue;
        *eq = 0;
        if (name && strcmp(entry, name) != 0)
            continue;
        *known = 1;
        if (port == 0 || atoi(eq + 1) == port)
            found = atoi(eq + 1);
    }
    free(copy);
    return found;
}

wchar16 *GetDLLVersion(void)
{
    return to_utf16("UniC10 stand-in 1.0");
}

void FreeWideChar(wchar16 *wideChar)
{
    free(wideChar);
}

/* "AUTOCONNECT", "AUTOCONNECT:<name>" or a reader's name. 0 connected, 1 unknown name, 2 none fits. */
int ConnectReader(const wchar16 *readerName, uint8_t comPort, uint32_t baudrate, uint8_t stopbits,
                  uint8_t databits, uint8_t parity)
{
    char *name = to_utf8(readerName);
    const char *wanted = name;
    int known, plain = 1;
    if (strcmp(name, "AUTOCONNECT") == 0) {
        wanted = NULL;
        plain = 0;
    } else if (strncmp(name, "AUTOCONNECT:", 12) == 0) {
        wanted = name + 12;
        plain = 0;
    }
    connected_port = find_reader(wanted, comPort, &known);
    free(name);
    if (plain && !known)
        return 1;
    return connected_port < 0 ? 2 : 0;
}

int CheckReaderConnection(void)
{
    return connected_port < 0 ? 1 : 0;
}

void DisconnectReader(void)
{
    connected_port = -1;
}

int GetConnectedComPort(uint8_t *comport)
{
    if (connected_port < 0)
        return 1;
    *comport = (uint8_t)connected_port;
    return 0;
}

/* The path comes with each '/' sent as character 2. 0 OK, 1 file missing, 2 no reader, 8 no XML. */
int PrepareCoding(const wchar16 *commXML, void *codingCallback, void *parent, int32_t *estimatedCreationSteps,
                  uint8_t *hasCardID, wchar16 **maxCardID, wchar16 **varData)
{
    if (connected_port < 0)
        return 2;
    char *path = to_utf8(commXML);
    for (char *c = path; *c; c++)
        if (*c == 2)
            *c = '/';
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f)
        return 1;
    int c;
    while ((c = fgetc(f)) == ' ' || c == '\t' || c == '\r' || c == '\n')
        ;
    fclose(f);
    if (c != '<')
        return 8;
    *estimatedCreationSteps = 0;
    *hasCardID = 0;
    *maxCardID = to_utf16("");
    *varData = to_utf16("");
    return 0;
}

/* 0 loaded, 1 file missing, 2 file empty. */
int LoadReadDefinition(const wchar16 *readDefFile)
{
    char *path = to_utf8(readDefFile);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f)
        return 1;
    int empty = fgetc(f) == EOF;
    fclose(f);
    if (empty)
        return 2;
    definition_loaded = 1;
    return 0;
}

/* 0 with a copy of the card's text, 1 when no reader, definition or card is there. */
int ReadCard(wchar16 **readData)
{
    const char *card = getenv("UNIC10_CARD");
    if (connected_port < 0 || !definition_loaded || !card)
        return 1;
    *readData = to_utf16(card);
    return 0;
}
