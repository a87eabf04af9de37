/* Stand-in for the handheld's system library coredll.dll (Windows CE), which this machine
 * lacks. It exports only what DeviceID.vb, Process.vb and Registry.vb declare, so that code
 * runs unchanged under Mono (App.config maps coredll.dll to this libcoredll.so):
 *   KernelIoControl  IOCTL_HAL_GET_DEVICEID: a DEVICE_ID from this machine's machine-id.
 *   CreateProcess    starts imageName with cmdLine as its arguments.
 *   GetLastError     the last error of this library.
 *   RegOpenKeyEx, RegQueryValueEx, RegCloseKey
 *                    read a plain text file that stands for the device's registry, named by the
 *                    environment variable COREDLL_REGISTRY, in the form of a .reg file:
 *                      [HKEY_LOCAL_MACHINE\Ident]
 *                      "Name"="text"
 *                      "Count"=dword:0000002a
 * Errors are handed back through errno, which Mono gives to Marshal.GetLastWin32Error. */
#define _GNU_SOURCE
#include <errno.h>
#include <iconv.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <wordexp.h>

#define IOCTL_HAL_GET_DEVICEID 0x01010054
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_MORE_DATA 234
#define REG_SZ 1
#define REG_DWORD 4
#define MAX_KEYS 64

extern char **environ;
static int last_error;

static int fail(int err)
{
    last_error = errno = err;
    return err;
}

int GetLastError(void)
{
    return last_error;
}

/* DEVICE_ID: size, preset-ID offset and length, platform-ID offset and length, then the IDs:
 * the first and second half of the 16 bytes of the machine-id. */
int KernelIoControl(int code, void *in, int inSize, uint8_t *out, int outSize, int *returned)
{
    unsigned int b[16];
    int32_t head[5] = {20 + 16, 20, 8, 28, 8};
    FILE *f;
    int i, n = 0;

    if (code != IOCTL_HAL_GET_DEVICEID || !(f = fopen("/etc/machine-id", "r")))
        return fail(ERROR_NOT_SUPPORTED), 0;
    while (n < 16 && fscanf(f, "%2x", &b[n]) == 1)
        n++;
    fclose(f);
    if (n < 16)
        return fail(ERROR_NOT_SUPPORTED), 0;
    if (outSize < head[0]) {
        if (outSize >= 4)
            memcpy(out, &head[0], 4);
        return fail(ERROR_INSUFFICIENT_BUFFER), 0;
    }
    memcpy(out, head, sizeof head);
    for (i = 0; i < 16; i++)
        out[20 + i] = (uint8_t)b[i];
    if (returned)
        *returned = head[0];
    return 1;
}

typedef struct {
    intptr_t hProcess, hThread;
    int32_t ProcessId, ThreadId;
} ProcessInfo;

int CreateProcess(const char *imageName, const char *cmdLine, void *pa, void *ta, int inherit,
                  int flags, void *env, void *dir, uint8_t *si, ProcessInfo *pi)
{
    wordexp_t we;
    pid_t pid;
    int err;
    size_t i;

    if (wordexp(cmdLine ? cmdLine : "", &we, WRDE_NOCMD) != 0)
        return fail(ERROR_FILE_NOT_FOUND), 0;
    char **argv = calloc(we.we_wordc + 2, sizeof *argv);
    argv[0] = (char *)imageName;
    for (i = 0; i < we.we_wordc; i++)
        argv[i + 1] = we.we_wordv[i];
    err = posix_spawnp(&pid, imageName, NULL, NULL, argv, environ);
    free(argv);
    wordfree(&we);
    if (err != 0)
        return fail(err == ENOENT ? ERROR_FILE_NOT_FOUND : err), 0;
    if (pi) {
        pi->hProcess = pid;
        pi->hThread = 0;
        pi->ProcessId = pid;
        pi->ThreadId = 0;
    }
    return 1;
}

/* An open key is its root's name and its path, as the file writes it in [ ]. */
static char *keys[MAX_KEYS];

int RegOpenKeyEx(int hKey, const char *subKey, int options, int sam, int *result)
{
    static const char *roots[] = {"HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER",
                                  "HKEY_LOCAL_MACHINE", "HKEY_USERS"};
    const char *file = getenv("COREDLL_REGISTRY");
    char line[1024], *name;
    FILE *f;
    int i, found = 0;

    if ((unsigned int)hKey < 0x80000000u || (unsigned int)hKey > 0x80000003u || !file)
        return fail(ERROR_FILE_NOT_FOUND);
    if (asprintf(&name, "[%s\\%s]", roots[hKey & 3], subKey ? subKey : "") < 0)
        return fail(ERROR_FILE_NOT_FOUND);
    if ((f = fopen(file, "r"))) {
        while (!found && fgets(line, sizeof line, f))
            found = strncasecmp(line, name, strlen(name)) == 0;
        fclose(f);
    }
    for (i = 0; found && i < MAX_KEYS && keys[i]; i++)
        ;
    if (!found || i == MAX_KEYS) {
        free(name);
        return fail(ERROR_FILE_NOT_FOUND);
    }
    keys[i] = name;
    *result = i + 1;
    return 0;
}

int RegCloseKey(int hKey)
{
    if (hKey < 1 || hKey > MAX_KEYS || !keys[hKey - 1])
        return fail(ERROR_FILE_NOT_FOUND);
    free(keys[hKey - 1]);
    keys[hKey - 1] = NULL;
    return 0;
}

/* A string comes back as UTF-16 with its terminating null, a dword as four bytes; with no
 * buffer, only the length is given. */
int RegQueryValueEx(int hKey, const char *valueName, int reserved, int *type, uint8_t *data,
                    int *cbData)
{
    char line[1024], want[512], *value = NULL, *end;
    uint8_t buf[2048];
    int len = 0, inKey = 0;
    FILE *f;

    if (hKey < 1 || hKey > MAX_KEYS || !keys[hKey - 1] || !(f = fopen(getenv("COREDLL_REGISTRY"), "r")))
        return fail(ERROR_FILE_NOT_FOUND);
    snprintf(want, sizeof want, "\"%s\"=", valueName ? valueName : "");
    while (!value && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[')
            inKey = strcasecmp(line, keys[hKey - 1]) == 0;
        else if (inKey && strncasecmp(line, want, strlen(want)) == 0)
            value = line + strlen(want);
    }
    fclose(f);
    if (!value)
        return fail(ERROR_FILE_NOT_FOUND);
    if (strncasecmp(value, "dword:", 6) == 0) {
        uint32_t n = (uint32_t)strtoul(value + 6, NULL, 16);
        memcpy(buf, &n, 4);
        len = 4;
        if (type)
            *type = REG_DWORD;
    } else if (value[0] == '"' && (end = strrchr(value + 1, '"'))) {
        char *src = value + 1, *dst = (char *)buf;
        size_t inLeft = end - src, outLeft = sizeof buf - 2;
        iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
        iconv(cd, &src, &inLeft, &dst, &outLeft);
        iconv_close(cd);
        len = sizeof buf - 2 - outLeft + 2;
        buf[len - 2] = buf[len - 1] = 0;
        if (type)
            *type = REG_SZ;
    } else {
        return fail(ERROR_FILE_NOT_FOUND);
    }
    if (data && *cbData < len) {
        *cbData = len;
        return fail(ERROR_MORE_DATA);
    }
    if (data)
        memcpy(data, buf, len);
    *cbData = len;
    return 0;
}
