/* Stand-in for Termb.dll, the vendor library of the ID-card reader (a device, not to be had here).
 * The reader counts as connected. A card lies on it while the folder named by the environment
 * variable TERMB_CARD holds the card's records: wz.txt (text, UTF-16) and xp.wlt (photo) for
 * Read_Content(1 or 2), newadd.txt for Read_Content(3). Read_Content copies them into the current
 * folder, where the device writes them; GetBmpPhoto writes the photo beside xp.wlt as zp.bmp (the
 * stand-in keeps the photo as a bitmap, so it copies it). Build: gcc -shared -fPIC -o libTermb.so */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static int copy_file(const char *from, const char *to)
{
    FILE *in = fopen(from, "rb"), *out;
    char buf[4096];
    size_t n;
    if (!in) return 0;
    out = fopen(to, "wb");
    if (!out) { fclose(in); return 0; }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fclose(in);
    fclose(out);
    return 1;
}

static int card_file(const char *name, char *path)
{
    const char *dir = getenv("TERMB_CARD");
    FILE *f;
    if (!dir) return 0;
    snprintf(path, 4096, "%s/%s", dir, name);
    if (!(f = fopen(path, "rb"))) return 0;
    fclose(f);
    return 1;
}

static int read_record(const char *name)
{
    char path[4096];
    return card_file(name, path) && copy_file(path, name);
}

int InitComm(int port) { return port; }
int InitCommExt(void) { return 1; }
int CloseComm(void) { return 1; }
int GetSAMStatus(void) { return 1; }

int Authenticate(void)
{
    char path[4096];
    return card_file("wz.txt", path) || card_file("newadd.txt", path);
}

int Read_Content(int active)
{
    if (active == 3) return read_record("newadd.txt");
    if (!read_record("wz.txt")) return 0;
    read_record("xp.wlt");
    return 1;
}

int GetBmpPhoto(const char *wlt)
{
    char from[4096], to[4096], *p;
    snprintf(from, sizeof from, "%s", wlt);
    for (p = from; *p; p++) if (*p == '\\') *p = '/';
    snprintf(to, sizeof to, "%s", from);
    p = strrchr(to, '/');
    strcpy(p ? p + 1 : to, "zp.bmp");
    return copy_file(from, to);
}
