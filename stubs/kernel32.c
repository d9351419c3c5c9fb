/* Stand-in for Windows' kernel32.dll, for Mono on Linux: only the two profile calls that INIHelper
   (src/frmPayQr.vb) declares, GetPrivateProfileString and WritePrivateProfileString, with the same
   arguments and return values. App.config maps kernel32.dll to this library (libkernel32.so), which
   the build compiles with gcc. Mono passes the Declare's string arguments as UTF-8 and the StringBuilder
   buffer as UTF-16; the INI file is kept as UTF-8 text. */
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef uint16_t wchar16;

static size_t convert(const char *from, const char *to, const char *in, size_t inlen, char *out, size_t outlen)
{
    iconv_t cd = iconv_open(to, from);
    char *pin = (char *)in, *pout = out;
    size_t left = outlen;
    iconv(cd, &pin, &inlen, &pout, &left);
    iconv_close(cd);
    return outlen - left;
}

static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) return calloc(1, 1);
    fseek(f, 0, SEEK_END);
    long len = ftell(f);
    rewind(f);
    char *data = calloc(len + 1, 1);
    if (fread(data, 1, len, f) != (size_t)len) data[0] = 0;
    fclose(f);
    return data;
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Is this line "[section]"? Puts the name in *name. */
static int section_of(char *line, char **name)
{
    char *t = trim(line), *close = strchr(t, ']');
    if (*t != '[' || !close) return 0;
    *close = 0;
    *name = trim(t + 1);
    return 1;
}

/* Is this line "key=value" for the given key? Puts the value in *value. */
static int key_is(char *line, const char *key, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq) return 0;
    *eq = 0;
    int same = strcasecmp(trim(line), key) == 0;
    *eq = '=';
    if (same) *value = trim(eq + 1);
    return same;
}

/* Mono gives each string argument of a VB Declare back to the caller after the call, reading as many
   bytes as the string has UTF-16 units; text beyond ASCII would end there in a cut UTF-8 sequence and
   throw. The arguments are the callers' own copies, not read again: each is left as the whole
   characters that fit in that many bytes, padded with spaces. */
static void fit_for_copy_back(char *s)
{
    size_t units = 0, fit = 0, i, len = strlen(s);
    for (i = 0; i < len; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80) units += (unsigned char)s[i] >= 0xF0 ? 2 : 1;
    for (i = 0; i <= len; i++)
        if (i == len || ((unsigned char)s[i] & 0xC0) != 0x80) {
            if (i > units) break;
            fit = i;
        }
    memset(s + fit, ' ', units - fit);
}

int GetPrivateProfileString(char *section, char *name, char *def, wchar16 *ret, int size, char *path)
{
    if (size <= 0) return 0;
    char *data = read_file(path), *line, *save, *sec, *value;
    const char *found = def;
    int inside = 0;
    for (line = strtok_r(data, "\n", &save); line; line = strtok_r(NULL, "\n", &save)) {
        char copy[strlen(line) + 1];
        strcpy(copy, line);
        if (section_of(copy, &sec)) inside = strcasecmp(sec, section) == 0;
        else if (inside && key_is(line, name, &value)) { found = value; break; }
    }
    size_t bytes = convert("UTF-8", "UTF-16LE", found, strlen(found), (char *)ret, (size - 1) * 2);
    ret[bytes / 2] = 0;
    free(data);
    fit_for_copy_back(section); fit_for_copy_back(name); fit_for_copy_back(def); fit_for_copy_back(path);
    return (int)(bytes / 2);
}

int WritePrivateProfileString(char *section, char *name, char *value, char *path)
{
    if (!section || !name || !value) return 0;
    char *data = read_file(path), *line, *save, *sec, *old;
    size_t cap = strlen(data) + strlen(section) + strlen(name) + strlen(value) + 16;
    char *out = calloc(cap, 1);
    int inside = 0, done = 0;
    for (line = strtok_r(data, "\n", &save); line; line = strtok_r(NULL, "\n", &save)) {
        char copy[strlen(line) + 1];
        strcpy(copy, line);
        if (section_of(copy, &sec)) {
            if (inside && !done) { sprintf(out + strlen(out), "%s=%s\n", name, value); done = 1; }
            inside = strcasecmp(sec, section) == 0;
        } else if (inside && !done && key_is(line, name, &old)) {
            sprintf(out + strlen(out), "%s=%s\n", name, value);
            done = 1;
            continue;
        }
        sprintf(out + strlen(out), "%s\n", line);
    }
    if (!done && !inside) sprintf(out + strlen(out), "[%s]\n", section);
    if (!done) sprintf(out + strlen(out), "%s=%s\n", name, value);
    FILE *f = fopen(path, "wb");
    int ok = f && fputs(out, f) >= 0;
    if (f) fclose(f);
    free(data); free(out);
    fit_for_copy_back(section); fit_for_copy_back(name); fit_for_copy_back(value); fit_for_copy_back(path);
    return ok;
}
