/* Stand-in for minslp.dll, the maker's native library, with only the members that GNSUI calls.
 * Its state lives in plain files in one folder, $MINSLP_DIR or else ~/.minslp, so that every
 * process shares it:
 *   present            the client presence value
 *   stc_txt, stc_int   the server-to-client FIFOs, one item a line, oldest first
 *   startup            the startup entries, "name=path" a line
 *   <key>.reg          a registry key's entries, "entry=value" a line ('\' in the key becomes '_')
 * GNSUI.exe.config maps the decorated Windows names (_SetClientPresent@4, ...) to these. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define LINE 1024

static const char *state_path(const char *name, char *out)
{
    const char *dir = getenv("MINSLP_DIR");
    char home[LINE];
    if (!dir || !*dir) {
        snprintf(home, sizeof home, "%s/.minslp", getenv("HOME") ? getenv("HOME") : ".");
        dir = home;
    }
    mkdir(dir, 0777);
    snprintf(out, LINE, "%s/%s", dir, name);
    return out;
}

/* Reads the file's lines; returns how many, at most max. */
static int read_lines(const char *name, char lines[][LINE], int max)
{
    char path[LINE];
    int n = 0;
    FILE *f = fopen(state_path(name, path), "r");
    if (!f)
        return 0;
    while (n < max && fgets(lines[n], LINE, f)) {
        lines[n][strcspn(lines[n], "\r\n")] = 0;
        n++;
    }
    fclose(f);
    return n;
}

static int write_lines(const char *name, char lines[][LINE], int n)
{
    char path[LINE];
    FILE *f = fopen(state_path(name, path), "w");
    if (!f)
        return -1;
    for (int i = 0; i < n; i++)
        fprintf(f, "%s\n", lines[i]);
    fclose(f);
    return 0;
}

#define MAXLINES 256
static char buf[MAXLINES][LINE];

/* Takes the oldest item of a FIFO into item; -1 when the FIFO is empty. */
static int fifo_take(const char *name, char *item)
{
    int n = read_lines(name, buf, MAXLINES);
    if (n == 0)
        return -1;
    strcpy(item, buf[0]);
    write_lines(name, buf + 1, n - 1);
    return 0;
}

/* Finds "entry=" in the file's lines; returns its index, or -1 and n in *count. */
static int find_entry(const char *name, const char *entry, int *count)
{
    size_t len = strlen(entry);
    *count = read_lines(name, buf, MAXLINES);
    for (int i = 0; i < *count; i++)
        if (strncmp(buf[i], entry, len) == 0 && buf[i][len] == '=')
            return i;
    return -1;
}

static int set_entry(const char *name, const char *entry, const char *value)
{
    int n, i = find_entry(name, entry, &n);
    if (i < 0) {
        if (n == MAXLINES)
            return -1;
        i = n++;
    }
    snprintf(buf[i], LINE, "%s=%s", entry, value);
    return write_lines(name, buf, n);
}

static const char *key_file(const char *key, char *out)
{
    snprintf(out, LINE, "%s.reg", key);
    for (char *c = out; *c; c++)
        if (*c == '\\' || *c == '/')
            *c = '_';
    return out;
}

int SetClientPresent(int yesorno)
{
    snprintf(buf[0], LINE, "%d", yesorno);
    return write_lines("present", buf, 1);
}

int IsClientPresent(void)
{
    return read_lines("present", buf, 1) ? atoi(buf[0]) : 0;
}

int STCIntFifoRead(int *data)
{
    char item[LINE];
    if (fifo_take("stc_int", item) < 0)
        return -1;
    *data = atoi(item);
    return 0;
}

/* Copies at most maxlen characters and a terminating 0; returns the length, -1 when empty. */
int STCTxtFifoRead(char *data, int maxlen)
{
    char item[LINE];
    if (fifo_take("stc_txt", item) < 0)
        return -1;
    item[maxlen < LINE ? maxlen : LINE - 1] = 0;
    strcpy(data, item);
    return (int)strlen(data);
}

int SaveToRegHKCU(const char *key, const char *entry, const char *data)
{
    char file[LINE];
    return set_entry(key_file(key, file), entry, data);
}

/* data holds *uselen characters; *uselen comes back as the length of the value. Nonzero when
 * the entry is missing. */
int ReadFromRegHKCU(const char *key, const char *entry, char *data, int *uselen)
{
    char file[LINE];
    int n, i = find_entry(key_file(key, file), entry, &n);
    if (i < 0)
        return 2;
    const char *value = buf[i] + strlen(entry) + 1;
    int len = (int)strlen(value);
    if (len > *uselen)
        len = *uselen;
    memcpy(data, value, len);
    *uselen = len;
    return 0;
}

int AddToStartup(const char *what, const char *path)
{
    return set_entry("startup", what, path);
}

int RemoveFromStartup(const char *what)
{
    int n, i = find_entry("startup", what, &n);
    if (i < 0)
        return 0;
    memmove(buf[i], buf[i + 1], (size_t)(n - i - 1) * LINE);
    return write_lines("startup", buf, n - 1);
}
