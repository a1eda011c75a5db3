/* Stand-in for the CAD application's startup library (BELRETORAcadStartup.dll): it only records the application
   name and the arguments it is handed (UTF-16 strings), on standard output and in BELRETORAcadStartup.log in the
   temp folder ($TMPDIR, else /tmp). */
#include <stdio.h>
#include <stdlib.h>

static void put(FILE *f, const unsigned short *s)
{
    for (; s && *s; s++)
        if (*s < 0x80) fputc(*s, f);
        else if (*s < 0x800) { fputc(0xC0 | *s >> 6, f); fputc(0x80 | (*s & 0x3F), f); }
        else { fputc(0xE0 | *s >> 12, f); fputc(0x80 | (*s >> 6 & 0x3F), f); fputc(0x80 | (*s & 0x3F), f); }
}

void SetApplicationStartupHook(const unsigned short *args, const unsigned short *appName)
{
    char path[4096];
    const char *tmp = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s/BELRETORAcadStartup.log", tmp ? tmp : "/tmp");
    FILE *out[2] = { stdout, fopen(path, "a") };
    for (int i = 0; i < 2 && out[i]; i++) {
        fputs("SetApplicationStartupHook: application '", out[i]);
        put(out[i], appName);
        fputs("', arguments '", out[i]);
        put(out[i], args);
        fputs("'\n", out[i]);
        fflush(out[i]);
    }
    if (out[1]) fclose(out[1]);
}
