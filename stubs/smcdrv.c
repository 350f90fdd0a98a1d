/* Stand-in for the card reader's driver DLL, which is a device's library that can't be had here.
 * It reads the card from files: SMC_READERS names a folder whose subfolders are the readers (the
 * folder's name is the reader's name). A reader holds a card when it has a file card_type (the
 * card type as a number); each applet of the card is a subfolder named by its AID, holding one file
 * per data block, named by the block id. GetCardInfo's text buffers are the caller's space-filled
 * strings, so their length is what it may write. Every call returns 0, or -1 with the reason in err_code. */
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

enum { ERR_NO_FOLDER = 1, ERR_NO_READER, ERR_NO_CARD, ERR_NOT_OPEN, ERR_NO_APPLET, ERR_RANGE };

static char reader[4096];      /* the open reader's folder, empty when closed */
static char applet[4096];      /* the selected applet's folder, empty when none */

static short fail(int *err_code, int code) { *err_code = code; return -1; }

static int is_dir(const char *path) { struct stat st; return stat(path, &st) == 0 && S_ISDIR(st.st_mode); }

static int is_reader(const struct dirent *e)
{
    char path[4096];
    if (e->d_name[0] == '.') return 0;
    snprintf(path, sizeof path, "%s/%s", getenv("SMC_READERS"), e->d_name);
    return is_dir(path);
}

/* Reads a whole file; returns its size, or -1. */
static long read_file(const char *path, char **data)
{
    FILE *f = fopen(path, "rb");
    long size;
    if (!f) return -1;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    *data = malloc(size + 1);
    size = fread(*data, 1, size, f);
    (*data)[size] = 0;
    fclose(f);
    return size;
}

/* Each reader as a two-digit length followed by its name. */
short List_Reader(char *list, int *err_code)
{
    struct dirent **names;
    size_t room = strlen(list), used = 0;
    int n, i;
    if (!getenv("SMC_READERS") || (n = scandir(getenv("SMC_READERS"), &names, is_reader, alphasort)) < 0)
        return fail(err_code, ERR_NO_FOLDER);
    for (i = 0; i < n; i++) {
        char entry[300];
        int len = snprintf(entry, sizeof entry, "%02d%s", (int)strlen(names[i]->d_name) % 100, names[i]->d_name);
        if (used + len <= room) { memcpy(list + used, entry, len); used += len; }
        free(names[i]);
    }
    free(names);
    *err_code = 0;
    return 0;
}

short Open_Reader(const char *name, int *card_type, int *err_code)
{
    const char *folder = getenv("SMC_READERS");
    char path[4096], file[4200], *text;
    snprintf(path, sizeof path, "%s/%s", folder ? folder : "", name);
    if (!*name || !folder || !is_dir(path)) return fail(err_code, ERR_NO_READER);
    snprintf(file, sizeof file, "%s/card_type", path);
    if (read_file(file, &text) < 0) return fail(err_code, ERR_NO_CARD);
    *card_type = atoi(text);
    free(text);
    strcpy(reader, path);
    applet[0] = 0;
    *err_code = 0;
    return 0;
}

short Close_Device(int *err_code)
{
    if (!reader[0]) return fail(err_code, ERR_NOT_OPEN);
    reader[0] = applet[0] = 0;
    *err_code = 0;
    return 0;
}

short Select_Applet(const char *aid, int *err_code)
{
    char path[4096];
    if (!reader[0]) return fail(err_code, ERR_NOT_OPEN);
    snprintf(path, sizeof path, "%s/%s", reader, aid);
    if (!*aid || !is_dir(path)) return fail(err_code, ERR_NO_APPLET);
    strcpy(applet, path);
    *err_code = 0;
    return 0;
}

/* The five values are the lines of the ADM applet's block 0, each cut to its buffer's length. */
short GetCardInfo(char *version, char *raw_data, char *app_id, char *do_serial, char *card_service_version, int *status)
{
    char path[4096], *text, *line, *next;
    char *fields[] = { version, raw_data, app_id, do_serial, card_service_version };
    int i;
    if (!reader[0]) return fail(status, ERR_NOT_OPEN);
    snprintf(path, sizeof path, "%s/A000000084060002/0", reader);
    if (read_file(path, &text) < 0) return fail(status, ERR_NO_APPLET);
    for (i = 0, line = text; i < 5 && line; i++, line = next) {
        size_t room = strlen(fields[i]), len;
        next = strchr(line, '\n');
        if (next) *next++ = 0;
        len = strcspn(line, "\r");
        memcpy(fields[i], line, len < room ? len : room);
    }
    free(text);
    *status = 0;
    return 0;
}

/* Copies size bytes of the selected applet's block from offset. */
short Read_Data(int card_type, int block_id, int offset, int size, char *data, int *err_code)
{
    char path[4096], *block;
    long length;
    if (!reader[0]) return fail(err_code, ERR_NOT_OPEN);
    if (!applet[0]) return fail(err_code, ERR_NO_APPLET);
    snprintf(path, sizeof path, "%s/%d", applet, block_id);
    length = read_file(path, &block);
    if (length < 0) return fail(err_code, ERR_RANGE);
    if (offset < 0 || size < 0 || (long)offset + size > length) { free(block); return fail(err_code, ERR_RANGE); }
    memcpy(data, block + offset, size);
    free(block);
    *err_code = 0;
    return 0;
}
