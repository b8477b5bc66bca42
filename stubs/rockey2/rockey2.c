/* A stand-in for the USB key and its native library ROCKEY2.DLL, which cannot be had here.
 * It simulates one key whose memory (hardware ID, user ID, write-protect flag and five blocks
 * of 512 bytes) lives in the file that ROCKEY2_KEY names; the key is plugged in while that
 * file exists, and an empty file is a new blank key.
 * Build: gcc -shared -fPIC -o libROCKEY2.DLL.so rockey2.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define RY2ERR_NO_SUCH_DEVICE ((int)0xA0100001)
#define RY2ERR_NOT_OPENED_DEVICE ((int)0xA0100002)
#define RY2ERR_WRONG_INDEX ((int)0xA0100004)
#define RY2ERR_TOO_LONG_SEED ((int)0xA0100005)
#define RY2ERR_WRITE_PROTECT ((int)0xA0100006)
#define RY2ERR_OPEN_DEVICE ((int)0xA0100007)
#define RY2ERR_WRITE_REPORT ((int)0xA0100009)

#define BLOCKS 5
#define BLOCK_SIZE 512
#define HANDLES 256

struct key {
    int hid;
    int uid;
    int protect;
    char blocks[BLOCKS][BLOCK_SIZE];
};

static char opened[HANDLES];

static const char *key_path(void)
{
    const char *path = getenv("ROCKEY2_KEY");
    return path && *path ? path : NULL;
}

static int save_key(const struct key *k)
{
    FILE *f = fopen(key_path(), "wb");
    if (!f)
        return RY2ERR_WRITE_REPORT;
    size_t n = fwrite(k, sizeof *k, 1, f);
    return fclose(f) == 0 && n == 1 ? 0 : RY2ERR_WRITE_REPORT;
}

/* Loads the plugged-in key; a blank key gets its hardware ID here, when it is first used. */
static int load_key(struct key *k)
{
    FILE *f = key_path() ? fopen(key_path(), "rb") : NULL;
    if (!f)
        return RY2ERR_NO_SUCH_DEVICE;
    memset(k, 0, sizeof *k);
    fread(k, sizeof *k, 1, f);
    fclose(f);
    if (k->hid == 0) {
        k->hid = (int)(((unsigned)time(NULL) ^ ((unsigned)getpid() << 16)) & 0x7FFFFFFF) | 1;
        return save_key(k);
    }
    return 0;
}

static int load_opened(int hndl, struct key *k)
{
    if (hndl < 0 || hndl >= HANDLES || !opened[hndl])
        return RY2ERR_NOT_OPENED_DEVICE;
    return load_key(k);
}

static int load_block(int hndl, short block_index, struct key *k)
{
    int ret = load_opened(hndl, k);
    if (ret == 0 && (block_index < 0 || block_index >= BLOCKS))
        return RY2ERR_WRONG_INDEX;
    return ret;
}

int RY2_Find(void)
{
    struct key k;
    return load_key(&k) == 0 ? 1 : 0;
}

int RY2_Open(int mode, int uid, int *hid)
{
    struct key k;
    int ret = load_key(&k);
    if (ret != 0)
        return ret;
    if ((mode > 0 && k.uid != uid) || (mode < 0 && k.hid != *hid))
        return RY2ERR_NO_SUCH_DEVICE;
    *hid = k.hid;
    for (int h = 0; h < HANDLES; h++) {
        if (!opened[h]) {
            opened[h] = 1;
            return h;
        }
    }
    return RY2ERR_OPEN_DEVICE;
}

void RY2_Close(int hndl)
{
    if (hndl >= 0 && hndl < HANDLES)
        opened[hndl] = 0;
}

int RY2_GenUID(int hndl, int *uid, const char *seed, int isProtect)
{
    struct key k;
    int ret = load_opened(hndl, &k);
    if (ret != 0)
        return ret;
    if (strlen(seed) > 64)
        return RY2ERR_TOO_LONG_SEED;
    unsigned hash = 2166136261u; /* FNV-1a */
    for (const unsigned char *p = (const unsigned char *)seed; *p; p++)
        hash = (hash ^ *p) * 16777619u;
    k.uid = (int)(hash & 0x7FFFFFFF);
    if (isProtect == 1)
        k.protect = 1;
    ret = save_key(&k);
    if (ret == 0)
        *uid = k.uid;
    return ret;
}

int RY2_Write(int hndl, short block_index, const char *buffer512)
{
    struct key k;
    int ret = load_block(hndl, block_index, &k);
    if (ret != 0)
        return ret;
    if (k.protect)
        return RY2ERR_WRITE_PROTECT;
    memset(k.blocks[block_index], 0, BLOCK_SIZE);
    memcpy(k.blocks[block_index], buffer512, strnlen(buffer512, BLOCK_SIZE));
    return save_key(&k);
}

int RY2_Read(int hndl, short block_index, char *buffer512)
{
    struct key k;
    int ret = load_block(hndl, block_index, &k);
    if (ret != 0)
        return ret;
    memcpy(buffer512, k.blocks[block_index], BLOCK_SIZE);
    return 0;
}
