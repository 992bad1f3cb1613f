/* Stand-in for the Windows registry API of advapi32.dll: RegOpenKeyExA, RegQueryValueExA and
 * RegCloseKey, the three calls that Utilities makes. It reads the registry that Mono's own
 * Microsoft.Win32.Registry writes under $MONO_REGISTRY_PATH (default /etc/mono/registry): a root
 * is a folder (ClassesRoot, LocalMachine), each key a lower-cased folder below it, and the key's
 * values are in its values.xml. stubs/run builds it into libadvapi32.so. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define MAX_KEYS 64

static char *open_keys[MAX_KEYS]; /* the folder of each open key; its handle is its index + 1 */

/* The folder of a root key or of an open key, or NULL. */
static const char *key_folder(unsigned int key, char *buffer, size_t size)
{
    const char *base = getenv("MONO_REGISTRY_PATH");
    const char *root = key == 0x80000000u ? "ClassesRoot" : key == 0x80000002u ? "LocalMachine" : NULL;
    if (root) {
        snprintf(buffer, size, "%s/%s", base && *base ? base : "/etc/mono/registry", root);
        return buffer;
    }
    return key >= 1 && key <= MAX_KEYS ? open_keys[key - 1] : NULL;
}

int RegOpenKeyExA(unsigned int key, const char *sub_key, int options, int desired, int *result)
{
    char root[4096], *path, *p;
    const char *folder = key_folder(key, root, sizeof root);
    struct stat st;
    int i;
    (void)options; (void)desired;
    if (!folder)
        return ERROR_INVALID_HANDLE;
    path = malloc(strlen(folder) + strlen(sub_key ? sub_key : "") + 2);
    sprintf(path, "%s/%s", folder, sub_key ? sub_key : "");
    for (p = path + strlen(folder); *p; p++)
        *p = *p == '\\' ? '/' : (char)tolower((unsigned char)*p);
    while (p > path + strlen(folder) && p[-1] == '/')
        *--p = '\0';
    for (i = 0; i < MAX_KEYS && open_keys[i]; i++)
        ;
    if (stat(path, &st) != 0 || !S_ISDIR(st.st_mode) || i == MAX_KEYS) {
        free(path);
        return ERROR_FILE_NOT_FOUND;
    }
    open_keys[i] = path;
    *result = i + 1;
    return 0;
}

int RegCloseKey(unsigned int key)
{
    if (key < 1 || key > MAX_KEYS || !open_keys[key - 1])
        return ERROR_INVALID_HANDLE;
    free(open_keys[key - 1]);
    open_keys[key - 1] = NULL;
    return 0;
}

/* Copies XML text from start to end into out, resolving its entities; returns the bytes written. */
static size_t unescape(const char *start, const char *end, unsigned char *out)
{
    static const char *names[] = { "&lt;", "&gt;", "&amp;", "&quot;", "&apos;" };
    static const char chars[] = "<>&\"'";
    size_t n = 0;
    int i;
    while (start < end) {
        if (*start == '&') {
            for (i = 0; i < 5 && strncmp(start, names[i], strlen(names[i])) != 0; i++)
                ;
            if (i < 5) {
                out[n++] = (unsigned char)chars[i];
                start += strlen(names[i]);
                continue;
            }
            if (start[1] == '#') {
                char *after;
                unsigned long c = start[2] == 'x' ? strtoul(start + 3, &after, 16) : strtoul(start + 2, &after, 10);
                if (c < 0x80) {
                    out[n++] = (unsigned char)c;
                } else if (c < 0x800) {
                    out[n++] = (unsigned char)(0xC0 | c >> 6);
                    out[n++] = (unsigned char)(0x80 | (c & 0x3F));
                } else {
                    out[n++] = (unsigned char)(0xE0 | c >> 12);
                    out[n++] = (unsigned char)(0x80 | (c >> 6 & 0x3F));
                    out[n++] = (unsigned char)(0x80 | (c & 0x3F));
                }
                start = after + 1;
                continue;
            }
        }
        out[n++] = (unsigned char)*start++;
    }
    return n;
}

/* The value of attribute name="..." within tag, unescaped into out, or -1 when it is absent. */
static long attribute(const char *tag, const char *tag_end, const char *name, unsigned char *out)
{
    size_t len = strlen(name);
    const char *p, *end;
    for (p = tag; p + len + 2 < tag_end; p++)
        if (isspace((unsigned char)*p) && strncmp(p + 1, name, len) == 0 && p[len + 1] == '=' && p[len + 2] == '"') {
            p += len + 3;
            end = strchr(p, '"');
            return end && end < tag_end ? (long)unescape(p, end, out) : -1;
        }
    return -1;
}

static size_t base64_decode(const char *start, const char *end, unsigned char *out)
{
    static const char digits[] = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
    unsigned long bits = 0;
    int count = 0;
    size_t n = 0;
    const char *d;
    for (; start < end; start++) {
        if (*start == '=' || !(d = strchr(digits, *start)) || !*start)
            continue;
        bits = bits << 6 | (unsigned long)(d - digits);
        if ((count += 6) >= 8) {
            count -= 8;
            out[n++] = (unsigned char)(bits >> count);
        }
    }
    return n;
}

/* Reads the value's data in its Windows form into out (which has room for the content's length
 * plus two bytes); returns its size and sets *type. */
static size_t value_data(const char *kind, const char *start, const char *end, unsigned char *out, int *type)
{
    size_t n = 0;
    if (strcmp(kind, "string") == 0 || strcmp(kind, "expand") == 0) {
        *type = kind[0] == 's' ? 1 : 2;
        n = unescape(start, end, out);
        out[n++] = 0;
    } else if (strcmp(kind, "bytearray") == 0) {
        *type = 3;
        n = base64_decode(start, end, out);
    } else if (strcmp(kind, "int") == 0 || strcmp(kind, "qword") == 0) {
        long long number = strtoll(start, NULL, 10);
        *type = kind[0] == 'i' ? 4 : 11;
        n = kind[0] == 'i' ? 4 : 8;
        memcpy(out, &number, n); /* little-endian, as on Windows */
    } else if (strcmp(kind, "string-array") == 0) {
        const char *s = start, *e;
        *type = 7;
        while ((s = strstr(s, "<string>")) && s < end && (e = strstr(s, "</string>"))) {
            n += unescape(s + 8, e, out + n);
            out[n++] = 0;
            s = e + 9;
        }
        if (n == 0)
            out[n++] = 0;
        out[n++] = 0;
    } else {
        *type = 0;
    }
    return n;
}

int RegQueryValueExA(unsigned int key, const char *value_name, int reserved, int *type, unsigned char *data, int *data_size)
{
    char root[4096], path[4200];
    const char *folder = key_folder(key, root, sizeof root);
    const char *wanted = value_name ? value_name : "";
    char *xml, *tag, *tag_end, *end;
    unsigned char *name, *kind, *out;
    FILE *file;
    long length;
    int result = ERROR_FILE_NOT_FOUND, found_type;
    size_t size;
    (void)reserved;
    if (!folder)
        return ERROR_INVALID_HANDLE;
    snprintf(path, sizeof path, "%s/values.xml", folder);
    if (!(file = fopen(path, "rb")))
        return ERROR_FILE_NOT_FOUND;
    fseek(file, 0, SEEK_END);
    length = ftell(file);
    rewind(file);
    xml = calloc(1, (size_t)length + 1);
    name = malloc((size_t)length + 3);
    kind = malloc((size_t)length + 3);
    out = malloc((size_t)length + 3);
    length = (long)fread(xml, 1, (size_t)length, file);
    fclose(file);
    for (tag = strstr(xml, "<value"); tag; tag = strstr(tag + 1, "<value")) {
        long name_len, kind_len;
        if (!(tag_end = strchr(tag, '>')))
            break;
        end = tag_end[-1] == '/' ? tag_end + 1 : strstr(tag_end, "</value>");
        name_len = attribute(tag, tag_end, "name", name);
        kind_len = attribute(tag, tag_end, "type", kind);
        if (!end)
            break;
        if (name_len < 0 || kind_len < 0)
            continue;
        name[name_len] = 0;
        kind[kind_len] = 0;
        if (strcasecmp((char *)name, wanted) != 0)
            continue;
        size = value_data((char *)kind, tag_end + 1, end, out, &found_type);
        if (type)
            *type = found_type;
        if (data && (size_t)*data_size < size) {
            result = ERROR_MORE_DATA;
        } else {
            if (data)
                memcpy(data, out, size);
            result = 0;
        }
        *data_size = (int)size;
        break;
    }
    free(xml);
    free(name);
    free(kind);
    free(out);
    return result;
}
