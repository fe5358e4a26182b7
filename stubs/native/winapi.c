/* Stand-in for the Windows DLLs that HSSP Prime calls, for Mono on Linux (see README.md):
 * user32 (GetKeyState, keybd_event): the keyboard's toggle state for each virtual key;
 * crypt32 (CryptProtectData, CryptUnprotectData): a reversible transform keyed to the current user;
 * kernel32 (LocalFree): frees what the crypt32 calls allocated.
 * stubs/run.sh builds it and loads it as libuser32.so and libcrypt32.so on LD_LIBRARY_PATH, and
 * with LD_PRELOAD, since Mono maps kernel32.dll to the process itself. */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define KEYEVENTF_KEYUP 2
#define ERROR_INVALID_DATA 13
#define HEADER 16

typedef struct { uint32_t cbData; unsigned char *pbData; } DATA_BLOB;

static unsigned char toggled[256];

short GetKeyState(int virtualKey) {
    return virtualKey >= 0 && virtualKey < 256 ? toggled[virtualKey] : 0;
}

void keybd_event(unsigned char virtualKey, unsigned char scanCode, uint32_t flags, uintptr_t extraInfo) {
    (void)scanCode; (void)extraInfo;
    /* A key-down flips the lock; the key-up leaves it. */
    if (!(flags & KEYEVENTF_KEYUP)) toggled[virtualKey] ^= 1;
}

void *LocalFree(void *memory) {
    free(memory);
    return NULL;
}

static uint32_t fnv1a(const unsigned char *data, size_t length, uint32_t hash) {
    for (size_t i = 0; i < length; i++) hash = (hash ^ data[i]) * 16777619u;
    return hash;
}

/* The user's key, and from it a keystream that is XORed over the data. */
static uint64_t user_key(void) {
    uid_t uid = getuid();
    return 0x9E3779B97F4A7C15ull ^ fnv1a((const unsigned char *)&uid, sizeof uid, 2166136261u);
}

static void mask(unsigned char *data, size_t length, uint64_t state) {
    for (size_t i = 0; i < length; i++) {
        state ^= state << 13; state ^= state >> 7; state ^= state << 17;
        data[i] ^= (unsigned char)(state >> 32);
    }
}

static void put32(unsigned char *at, uint32_t value) { memcpy(at, &value, 4); }
static uint32_t get32(const unsigned char *at) { uint32_t value; memcpy(&value, at, 4); return value; }

/* Output: "HDP1", the user's tag, the plain data's checksum and length, then the masked data. */
int CryptProtectData(DATA_BLOB *in, const void *description, void *entropy, void *reserved, void *prompt,
                     int flags, DATA_BLOB *out) {
    (void)description; (void)entropy; (void)reserved; (void)prompt; (void)flags;
    uint64_t key = user_key();
    unsigned char *result = malloc(HEADER + in->cbData);
    if (result == NULL) { errno = ENOMEM; return 0; }
    memcpy(result, "HDP1", 4);
    put32(result + 4, (uint32_t)key);
    put32(result + 8, fnv1a(in->pbData, in->cbData, 2166136261u));
    put32(result + 12, in->cbData);
    memcpy(result + HEADER, in->pbData, in->cbData);
    mask(result + HEADER, in->cbData, key);
    out->cbData = HEADER + in->cbData;
    out->pbData = result;
    return 1;
}

/* Data of another user, or corrupt data, fails instead of decoding. */
int CryptUnprotectData(DATA_BLOB *in, void *description, void *entropy, void *reserved, void *prompt,
                       int flags, DATA_BLOB *out) {
    (void)description; (void)entropy; (void)reserved; (void)prompt; (void)flags;
    uint64_t key = user_key();
    if (in->cbData < HEADER || memcmp(in->pbData, "HDP1", 4) != 0 || get32(in->pbData + 4) != (uint32_t)key ||
        get32(in->pbData + 12) != in->cbData - HEADER) {
        errno = ERROR_INVALID_DATA;
        return 0;
    }
    uint32_t length = in->cbData - HEADER;
    unsigned char *result = malloc(length ? length : 1);
    if (result == NULL) { errno = ENOMEM; return 0; }
    memcpy(result, in->pbData + HEADER, length);
    mask(result, length, key);
    if (fnv1a(result, length, 2166136261u) != get32(in->pbData + 8)) {
        free(result);
        errno = ERROR_INVALID_DATA;
        return 0;
    }
    out->cbData = length;
    out->pbData = result;
    return 1;
}
