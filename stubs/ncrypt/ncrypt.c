/*
 * Stand-in for the Windows DPAPI-NG calls of ncrypt.dll (and kernel32's LocalFree) that
 * WindowsVaultKey uses, for Linux under Mono, which loads this library in their place through a
 * dllmap in BelvoRix.exe.config. It protects for real: a secret is sealed with AES-256-GCM under a
 * key of this user (rule "LOCAL=user") or a key named after the group SID of the rule, kept in
 * $XDG_CONFIG_HOME/talreno-ncrypt (or ~/.config/talreno-ncrypt), created on first use with
 * owner-only rights. The sealed blob names its rule, as DPAPI-NG blobs do, and data sealed under
 * another key fails its tag check and is refused.
 *
 * Blob: "TNG1" | rule length (4 bytes) | rule (UTF-8) | nonce (12) | tag (16) | cipher text.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>
#include <openssl/evp.h>
#include <openssl/rand.h>

#define NTE_BAD_DATA 0x80090005u
#define NTE_INVALID_PARAMETER 0x80090027u
#define NTE_NO_KEY 0x8009000Du
#define NTE_NO_MEMORY 0x8009000Eu

typedef struct { char rule[512]; } descriptor;

/* Mono hands a Unicode string as UTF-16; the rules are ASCII. */
static int narrow(const uint16_t *wide, char *out, size_t size) {
    size_t i = 0;
    for (; wide[i]; i++) {
        if (i + 1 >= size || wide[i] > 0x7f) return 0;
        out[i] = (char)wide[i];
    }
    out[i] = 0;
    return 1;
}

/* Reads (or creates) the 32-byte key for a rule: LOCAL=user is this user's key, SID=x the group's. */
static int rule_key(const char *rule, unsigned char key[32]) {
    char folder[1024], path[1200], name[600];
    const char *base = getenv("XDG_CONFIG_HOME");
    if (base && *base) snprintf(folder, sizeof folder, "%s/talreno-ncrypt", base);
    else snprintf(folder, sizeof folder, "%s/.config/talreno-ncrypt", getenv("HOME") ? getenv("HOME") : ".");
    if (strcmp(rule, "LOCAL=user") == 0) snprintf(name, sizeof name, "user");
    else if (strncmp(rule, "SID=", 4) == 0) snprintf(name, sizeof name, "group-%s", rule + 4);
    else return 0;
    for (char *c = name; *c; c++) if (*c == '/' || *c == '.') *c = '_';
    snprintf(path, sizeof path, "%s/%s.key", folder, name);
    int fd = open(path, O_RDONLY);
    if (fd < 0) {
        char parent[1100];
        snprintf(parent, sizeof parent, "%s", folder);
        char *slash = strrchr(parent, '/');
        if (slash) { *slash = 0; mkdir(parent, 0700); }
        mkdir(folder, 0700);
        if (RAND_bytes(key, 32) != 1) return 0;
        fd = open(path, O_WRONLY | O_CREAT | O_EXCL, 0600);
        if (fd >= 0) {
            int ok = write(fd, key, 32) == 32;
            close(fd);
            return ok;
        }
        if (errno != EEXIST) return 0;
        fd = open(path, O_RDONLY);
        if (fd < 0) return 0;
    }
    int ok = read(fd, key, 32) == 32;
    close(fd);
    return ok;
}

static int gcm(int encrypt, const unsigned char *key, const unsigned char *nonce, const unsigned char *aad, int aadLength,
               const unsigned char *in, int length, unsigned char *out, unsigned char *tag) {
    EVP_CIPHER_CTX *ctx = EVP_CIPHER_CTX_new();
    int n = 0, ok = ctx != NULL
        && EVP_CipherInit_ex(ctx, EVP_aes_256_gcm(), NULL, key, nonce, encrypt) == 1
        && EVP_CipherUpdate(ctx, NULL, &n, aad, aadLength) == 1
        && (length == 0 || EVP_CipherUpdate(ctx, out, &n, in, length) == 1)
        && (encrypt || EVP_CIPHER_CTX_ctrl(ctx, EVP_CTRL_GCM_SET_TAG, 16, tag) == 1)
        && EVP_CipherFinal_ex(ctx, out + (length ? n : 0), &n) == 1
        && (!encrypt || EVP_CIPHER_CTX_ctrl(ctx, EVP_CTRL_GCM_GET_TAG, 16, tag) == 1);
    EVP_CIPHER_CTX_free(ctx);
    return ok;
}

int32_t NCryptCreateProtectionDescriptor(const uint16_t *rule, uint32_t flags, void **handle) {
    (void)flags;
    if (!rule || !handle) return (int32_t)NTE_INVALID_PARAMETER;
    descriptor *d = calloc(1, sizeof *d);
    if (!d) return (int32_t)NTE_NO_MEMORY;
    unsigned char probe[32];
    if (!narrow(rule, d->rule, sizeof d->rule) || !rule_key(d->rule, probe)) { free(d); return (int32_t)NTE_INVALID_PARAMETER; }
    *handle = d;
    return 0;
}

int32_t NCryptCloseProtectionDescriptor(void *handle) {
    free(handle);
    return 0;
}

int32_t NCryptProtectSecret(void *handle, uint32_t flags, const unsigned char *data, uint32_t length,
                            void *allocator, void *window, unsigned char **output, uint32_t *outputLength) {
    (void)flags; (void)allocator; (void)window;
    descriptor *d = handle;
    unsigned char key[32];
    if (!d || !output || !outputLength) return (int32_t)NTE_INVALID_PARAMETER;
    if (!rule_key(d->rule, key)) return (int32_t)NTE_NO_KEY;
    uint32_t ruleLength = (uint32_t)strlen(d->rule), header = 8 + ruleLength;
    unsigned char *blob = malloc(header + 28 + length);
    if (!blob) return (int32_t)NTE_NO_MEMORY;
    memcpy(blob, "TNG1", 4);
    memcpy(blob + 4, &ruleLength, 4);
    memcpy(blob + 8, d->rule, ruleLength);
    unsigned char *nonce = blob + header, *tag = nonce + 12, *cipher = tag + 16;
    if (RAND_bytes(nonce, 12) != 1 || !gcm(1, key, nonce, blob, (int)header, data, (int)length, cipher, tag)) {
        free(blob);
        return (int32_t)NTE_BAD_DATA;
    }
    OPENSSL_cleanse(key, sizeof key);
    *output = blob;
    *outputLength = header + 28 + length;
    return 0;
}

int32_t NCryptUnprotectSecret(void **descriptorOut, uint32_t flags, const unsigned char *data, uint32_t length,
                              void *allocator, void *window, unsigned char **output, uint32_t *outputLength) {
    (void)descriptorOut; (void)flags; (void)allocator; (void)window;
    unsigned char key[32];
    uint32_t ruleLength;
    char rule[512];
    if (!data || !output || !outputLength) return (int32_t)NTE_INVALID_PARAMETER;
    if (length < 8 || memcmp(data, "TNG1", 4) != 0) return (int32_t)NTE_BAD_DATA;
    memcpy(&ruleLength, data + 4, 4);
    if (ruleLength >= sizeof rule || length < 8 + ruleLength + 28) return (int32_t)NTE_BAD_DATA;
    memcpy(rule, data + 8, ruleLength);
    rule[ruleLength] = 0;
    if (!rule_key(rule, key)) return (int32_t)NTE_NO_KEY;
    uint32_t header = 8 + ruleLength, plainLength = length - header - 28;
    unsigned char *plain = malloc(plainLength ? plainLength : 1);
    if (!plain) return (int32_t)NTE_NO_MEMORY;
    const unsigned char *nonce = data + header;
    unsigned char tag[16];
    memcpy(tag, nonce + 12, 16);
    int ok = gcm(0, key, nonce, data, (int)header, nonce + 28, (int)plainLength, plain, tag);
    OPENSSL_cleanse(key, sizeof key);
    if (!ok) { free(plain); return (int32_t)NTE_BAD_DATA; }
    *output = plain;
    *outputLength = plainLength;
    return 0;
}

void *LocalFree(void *memory) {
    free(memory);
    return NULL;
}
