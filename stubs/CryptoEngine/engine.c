/*
 * Stand-in for the native FIPS crypto engine that 001_ValvoVexCrypto/src/Hg_FIPS712.cs
 * (ValvoVexCryptoInterop) DllImports with Cdecl; that engine is not in the tree.
 * The real work is handed on to OpenSSL's libcrypto: AES-128/192/256 in ECB/CBC with no padding
 * or RFC 2040 padding, MD5, SHA-1, SHA-256/384/512 and HMACs over them, context zeroize,
 * version, self test and state. The generator entry points are left out: their C# declarations
 * are Obsolete(error) and nothing can call them.
 *
 * Contexts are caller-allocated blocks (the C# side allocates 2048 bytes) that the C# side copies
 * out byte for byte when it serializes an operation and back into a new block when it resumes.
 * So a context holds no pointers but one: for SHA-2 (hash and HMAC) the 8 bytes at offset 16 are
 * the absolute address of the hash state inside the same context, which the C# side rebases onto
 * the new block on restore. Everything else is plain data.
 *
 * Licence: the engine starts UNLICENSED. The stand-in cannot verify any licence key, so
 * MCSetLicenseKey refuses every key and operations answer MC_ERROR_UNLICENSED. Only
 * StandInSetLicensed, a stand-in-only export that tests call, moves it past the check.
 */
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <openssl/aes.h>
#include <openssl/crypto.h>
#include <openssl/md5.h>
#include <openssl/sha.h>

enum {
    MC_ERROR_NONE = 0, MC_ERROR_DISABLED = 31400, MC_ERROR_UNLICENSED = 31402,
    MC_ERROR_BAD_CONTEXT = 31403, MC_ERROR_BAD_ALGID = 31404, MC_ERROR_BAD_MODE = 31405,
    MC_ERROR_BAD_COUNT = 31407, MC_ERROR_BAD_DATA = 31408, MC_ERROR_MISC = 31420
};
enum {
    MC_ALG_NONE = 0, MC_ALG_AES_128 = 1, MC_ALG_AES_192 = 2, MC_ALG_AES_256 = 3, MC_ALG_SHA1 = 4,
    MC_ALG_MD5 = 5, MC_ALG_SHA256 = 6, MC_ALG_SHA384 = 7, MC_ALG_SHA512 = 8
};
enum { MC_CIPHER_MODE_ECB = 0, MC_CIPHER_MODE_CBC = 1 };
enum { MC_PADDING_NONE = 0, MC_PADDING_RFC2040 = 1 };
enum {
    MC_STATE_DISABLED = 0, MC_STATE_SELF_TEST = 1, MC_STATE_OPERATE = 2, MC_STATE_ERROR = 3,
    MC_STATE_UNLICENSED = 4
};

#define EXPORT __attribute__((visibility("default")))
#define CONTEXT_MAGIC 0x43434d53u
#define CONTEXT_BYTES 2048
#define BLOCK 16

enum { KIND_NONE = 0, KIND_ENCRYPT = 1, KIND_DECRYPT = 2, KIND_HASH = 3, KIND_HMAC = 4 };

typedef union {
    MD5_CTX md5;
    SHA_CTX sha1;
    SHA256_CTX sha256;
    SHA512_CTX sha512;
} hash_state;

typedef struct {
    hash_state run;   /* the message so far (the inner hash for an HMAC) */
    hash_state start; /* the state a new message starts from (inner pad absorbed for an HMAC) */
    hash_state outer; /* HMAC only: outer pad absorbed */
} hash_block;

typedef struct {
    AES_KEY key;
    unsigned char iv[BLOCK];  /* CBC chaining value */
    unsigned char buf[BLOCK]; /* bytes waiting for a whole block */
    uint32_t buflen;
} cipher_block;

typedef struct {
    uint32_t magic;
    uint32_t kind;
    uint32_t alg;
    uint16_t mode;
    uint16_t padding;
    hash_block *sha2; /* offset 16: SHA-2 only, points at u.hash of this same context */
    union {
        hash_block hash;
        cipher_block cipher;
    } u;
} mc_context;

_Static_assert(offsetof(mc_context, sha2) == 16, "interior pointer must sit at offset 16");
_Static_assert(sizeof(mc_context) <= CONTEXT_BYTES, "context must fit the caller's block");

static volatile int g_state = MC_STATE_UNLICENSED;

static int ready(void)
{
    switch (g_state) {
    case MC_STATE_OPERATE: return MC_ERROR_NONE;
    case MC_STATE_UNLICENSED: return MC_ERROR_UNLICENSED;
    default: return MC_ERROR_DISABLED;
    }
}

/* ---- hashes ---- */

static size_t hash_len(uint32_t alg)
{
    switch (alg) {
    case MC_ALG_MD5: return MD5_DIGEST_LENGTH;
    case MC_ALG_SHA1: return SHA_DIGEST_LENGTH;
    case MC_ALG_SHA256: return SHA256_DIGEST_LENGTH;
    case MC_ALG_SHA384: return SHA384_DIGEST_LENGTH;
    case MC_ALG_SHA512: return SHA512_DIGEST_LENGTH;
    default: return 0;
    }
}

static size_t hash_block_len(uint32_t alg)
{
    return (alg == MC_ALG_SHA384 || alg == MC_ALG_SHA512) ? SHA512_CBLOCK : 64;
}

static int is_sha2(uint32_t alg)
{
    return alg == MC_ALG_SHA256 || alg == MC_ALG_SHA384 || alg == MC_ALG_SHA512;
}

static void h_init(uint32_t alg, hash_state *s)
{
    switch (alg) {
    case MC_ALG_MD5: MD5_Init(&s->md5); break;
    case MC_ALG_SHA1: SHA1_Init(&s->sha1); break;
    case MC_ALG_SHA256: SHA256_Init(&s->sha256); break;
    case MC_ALG_SHA384: SHA384_Init(&s->sha512); break;
    case MC_ALG_SHA512: SHA512_Init(&s->sha512); break;
    }
}

static void h_update(uint32_t alg, hash_state *s, const void *p, size_t n)
{
    switch (alg) {
    case MC_ALG_MD5: MD5_Update(&s->md5, p, n); break;
    case MC_ALG_SHA1: SHA1_Update(&s->sha1, p, n); break;
    case MC_ALG_SHA256: SHA256_Update(&s->sha256, p, n); break;
    case MC_ALG_SHA384: SHA384_Update(&s->sha512, p, n); break;
    case MC_ALG_SHA512: SHA512_Update(&s->sha512, p, n); break;
    }
}

static void h_final(uint32_t alg, hash_state *s, unsigned char *out)
{
    switch (alg) {
    case MC_ALG_MD5: MD5_Final(out, &s->md5); break;
    case MC_ALG_SHA1: SHA1_Final(out, &s->sha1); break;
    case MC_ALG_SHA256: SHA256_Final(out, &s->sha256); break;
    case MC_ALG_SHA384: SHA384_Final(out, &s->sha512); break;
    case MC_ALG_SHA512: SHA512_Final(out, &s->sha512); break;
    }
}

/* Starts a hash or HMAC context; key is NULL for a plain hash. */
static int hash_start(mc_context *c, uint32_t kind, uint32_t alg, const unsigned char *key, int nkey)
{
    unsigned char k0[SHA512_CBLOCK], pad[SHA512_CBLOCK];
    size_t bs = hash_block_len(alg), i;
    hash_block *h;

    if (c == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (hash_len(alg) == 0)
        return MC_ERROR_BAD_ALGID;
    if (kind == KIND_HMAC && (nkey < 0 || (nkey > 0 && key == NULL)))
        return nkey < 0 ? MC_ERROR_BAD_COUNT : MC_ERROR_BAD_DATA;

    OPENSSL_cleanse(c, sizeof *c);
    c->magic = CONTEXT_MAGIC;
    c->kind = kind;
    c->alg = alg;
    h = &c->u.hash;
    c->sha2 = is_sha2(alg) ? h : NULL;

    h_init(alg, &h->start);
    if (kind == KIND_HMAC) {
        /* RFC 2104: a key longer than the block is hashed first, then padded with zeros. */
        memset(k0, 0, sizeof k0);
        if ((size_t)nkey > bs) {
            h_init(alg, &h->run);
            h_update(alg, &h->run, key, (size_t)nkey);
            h_final(alg, &h->run, k0);
        } else if (nkey > 0) {
            memcpy(k0, key, (size_t)nkey);
        }
        for (i = 0; i < bs; i++)
            pad[i] = k0[i] ^ 0x36;
        h_update(alg, &h->start, pad, bs);
        for (i = 0; i < bs; i++)
            pad[i] = k0[i] ^ 0x5c;
        h_init(alg, &h->outer);
        h_update(alg, &h->outer, pad, bs);
        OPENSSL_cleanse(k0, sizeof k0);
        OPENSSL_cleanse(pad, sizeof pad);
    }
    h->run = h->start;
    return MC_ERROR_NONE;
}

/* The hash block of a started context of this kind, or NULL. */
static hash_block *hash_of(mc_context *c, uint32_t kind)
{
    if (c == NULL || c->magic != CONTEXT_MAGIC || c->kind != kind || hash_len(c->alg) == 0)
        return NULL;
    if (!is_sha2(c->alg))
        return &c->u.hash;
    /* A restored SHA-2 context is only usable once its interior pointer has been rebased. */
    return c->sha2 == &c->u.hash ? c->sha2 : NULL;
}

static int hash_update(mc_context *c, uint32_t kind, const unsigned char *in, int n)
{
    hash_block *h = hash_of(c, kind);
    if (h == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (n < 0)
        return MC_ERROR_BAD_COUNT;
    if (n > 0 && in == NULL)
        return MC_ERROR_BAD_DATA;
    if (n > 0)
        h_update(c->alg, &h->run, in, (size_t)n);
    return MC_ERROR_NONE;
}

/* Writes the digest; the context is then ready for a new message (same key for an HMAC). */
static int hash_finish(mc_context *c, uint32_t kind, unsigned char *out, int *outlen)
{
    unsigned char inner[SHA512_DIGEST_LENGTH];
    hash_block *h = hash_of(c, kind);
    hash_state outer;

    if (h == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (out == NULL || outlen == NULL)
        return MC_ERROR_BAD_DATA;
    if (kind == KIND_HMAC) {
        h_final(c->alg, &h->run, inner);
        outer = h->outer;
        h_update(c->alg, &outer, inner, hash_len(c->alg));
        h_final(c->alg, &outer, out);
        OPENSSL_cleanse(inner, sizeof inner);
        OPENSSL_cleanse(&outer, sizeof outer);
    } else {
        h_final(c->alg, &h->run, out);
    }
    *outlen = (int)hash_len(c->alg);
    h->run = h->start;
    return MC_ERROR_NONE;
}

/* ---- AES ---- */

static int cipher_start(mc_context *c, uint32_t kind, int alg, int mode, int padding,
                        const unsigned char *key, const unsigned char *iv)
{
    int bits = alg == MC_ALG_AES_128 ? 128 : alg == MC_ALG_AES_192 ? 192 : alg == MC_ALG_AES_256 ? 256 : 0;
    int rc;

    if (c == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (bits == 0)
        return MC_ERROR_BAD_ALGID;
    if ((mode != MC_CIPHER_MODE_ECB && mode != MC_CIPHER_MODE_CBC) ||
        (padding != MC_PADDING_NONE && padding != MC_PADDING_RFC2040))
        return MC_ERROR_BAD_MODE;
    if (key == NULL || (mode == MC_CIPHER_MODE_CBC && iv == NULL))
        return MC_ERROR_BAD_DATA;

    OPENSSL_cleanse(c, sizeof *c);
    rc = kind == KIND_ENCRYPT ? AES_set_encrypt_key(key, bits, &c->u.cipher.key)
                              : AES_set_decrypt_key(key, bits, &c->u.cipher.key);
    if (rc != 0)
        return MC_ERROR_BAD_DATA;
    if (mode == MC_CIPHER_MODE_CBC)
        memcpy(c->u.cipher.iv, iv, BLOCK);
    c->magic = CONTEXT_MAGIC;
    c->kind = kind;
    c->alg = (uint32_t)alg;
    c->mode = (uint16_t)mode;
    c->padding = (uint16_t)padding;
    return MC_ERROR_NONE;
}

static cipher_block *cipher_of(mc_context *c, uint32_t kind)
{
    if (c == NULL || c->magic != CONTEXT_MAGIC || c->kind != kind || c->u.cipher.buflen > BLOCK)
        return NULL;
    return &c->u.cipher;
}

static void one_block(mc_context *c, const unsigned char *in, unsigned char *out)
{
    cipher_block *k = &c->u.cipher;
    int enc = c->kind == KIND_ENCRYPT ? AES_ENCRYPT : AES_DECRYPT;

    if (c->mode == MC_CIPHER_MODE_CBC)
        AES_cbc_encrypt(in, out, BLOCK, &k->key, k->iv, enc); /* updates the chaining value */
    else
        AES_ecb_encrypt(in, out, &k->key, enc);
}

/*
 * Buffers input and puts out whole blocks. A decryptor with padding keeps the last whole block
 * back until the final call, where the padding is taken off.
 */
static int cipher_update(mc_context *c, uint32_t kind, const unsigned char *in, int n,
                         unsigned char *out, int *outlen)
{
    cipher_block *k = cipher_of(c, kind);
    int hold = kind == KIND_DECRYPT && c != NULL && c->padding == MC_PADDING_RFC2040;
    int done = 0;
    uint32_t take;

    if (k == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (n < 0)
        return MC_ERROR_BAD_COUNT;
    if (outlen == NULL || (n > 0 && (in == NULL || out == NULL)))
        return MC_ERROR_BAD_DATA;
    while (n > 0) {
        if (k->buflen == BLOCK) {
            one_block(c, k->buf, out + done);
            done += BLOCK;
            k->buflen = 0;
        }
        take = BLOCK - k->buflen;
        if (take > (uint32_t)n)
            take = (uint32_t)n;
        memcpy(k->buf + k->buflen, in, take);
        k->buflen += take;
        in += take;
        n -= (int)take;
    }
    if (!hold && k->buflen == BLOCK) {
        one_block(c, k->buf, out + done);
        done += BLOCK;
        k->buflen = 0;
    }
    *outlen = done;
    return MC_ERROR_NONE;
}

/* Ends the operation; the context must be started again before further use. */
static int cipher_finish(mc_context *c, uint32_t kind, unsigned char *out, int *outlen)
{
    cipher_block *k = cipher_of(c, kind);
    unsigned char block[BLOCK];
    int rc = MC_ERROR_NONE, npad, i;

    if (k == NULL)
        return MC_ERROR_BAD_CONTEXT;
    if (out == NULL || outlen == NULL)
        return MC_ERROR_BAD_DATA;
    *outlen = 0;
    if (c->padding == MC_PADDING_NONE) {
        if (k->buflen != 0)
            rc = MC_ERROR_BAD_COUNT; /* input was not a whole number of blocks */
    } else if (kind == KIND_ENCRYPT) {
        /* RFC 2040: 1 to 16 bytes, each holding the number of bytes added. */
        npad = BLOCK - (int)k->buflen;
        memset(k->buf + k->buflen, npad, (size_t)npad);
        one_block(c, k->buf, out);
        *outlen = BLOCK;
    } else if (k->buflen != BLOCK) {
        rc = MC_ERROR_BAD_COUNT;
    } else {
        one_block(c, k->buf, block);
        npad = block[BLOCK - 1];
        if (npad < 1 || npad > BLOCK)
            rc = MC_ERROR_BAD_DATA;
        for (i = BLOCK - npad; rc == MC_ERROR_NONE && i < BLOCK; i++)
            if (block[i] != npad)
                rc = MC_ERROR_BAD_DATA;
        if (rc == MC_ERROR_NONE) {
            memcpy(out, block, (size_t)(BLOCK - npad));
            *outlen = BLOCK - npad;
        }
        OPENSSL_cleanse(block, sizeof block);
    }
    OPENSSL_cleanse(c, sizeof *c);
    return rc;
}

/* ---- self test: known answers from FIPS 197 (AES-128) and FIPS 180 (SHA-256 of "abc") ---- */

static int self_test(void)
{
    static const unsigned char aes_key[16] = {0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07,
                                              0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f};
    static const unsigned char aes_pt[16] = {0x00, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77,
                                             0x88, 0x99, 0xaa, 0xbb, 0xcc, 0xdd, 0xee, 0xff};
    static const unsigned char aes_ct[16] = {0x69, 0xc4, 0xe0, 0xd8, 0x6a, 0x7b, 0x04, 0x30,
                                             0xd8, 0xcd, 0xb7, 0x80, 0x70, 0xb4, 0xc5, 0x5a};
    static const unsigned char sha_abc[32] = {
        0xba, 0x78, 0x16, 0xbf, 0x8f, 0x01, 0xcf, 0xea, 0x41, 0x41, 0x40, 0xde, 0x5d, 0xae, 0x22, 0x23,
        0xb0, 0x03, 0x61, 0xa3, 0x96, 0x17, 0x7a, 0x9c, 0xb4, 0x10, 0xff, 0x61, 0xf2, 0x00, 0x15, 0xad};
    unsigned char out[32];
    AES_KEY key;
    int ok;

    AES_set_encrypt_key(aes_key, 128, &key);
    AES_encrypt(aes_pt, out, &key);
    ok = memcmp(out, aes_ct, 16) == 0;
    SHA256((const unsigned char *)"abc", 3, out);
    ok = ok && memcmp(out, sha_abc, 32) == 0;
    OPENSSL_cleanse(&key, sizeof key);
    return ok;
}

/* ---- exports ---- */

EXPORT int MCSetLicenseKey(const char *szLicenseKey)
{
    (void)szLicenseKey; /* no key can be verified here, so none is accepted */
    return MC_ERROR_UNLICENSED;
}

EXPORT int MCGetState(void)
{
    return g_state;
}

EXPORT const char *MCGetVersion(void)
{
    static char version[160];
    if (version[0] == '\0')
        snprintf(version, sizeof version, "CryptoEngine stand-in 1.0 over %s", OpenSSL_version(OPENSSL_VERSION));
    return version;
}

EXPORT int MCSelfTest(void)
{
    if (self_test())
        return MC_ERROR_NONE;
    g_state = MC_STATE_ERROR;
    return MC_ERROR_MISC;
}

EXPORT int MCZeroizeContext(mc_context *context)
{
    if (context == NULL)
        return MC_ERROR_BAD_CONTEXT;
    OPENSSL_cleanse(context, sizeof *context);
    return MC_ERROR_NONE;
}

#define CHECK_READY() do { int r_ = ready(); if (r_ != MC_ERROR_NONE) return r_; } while (0)

EXPORT int MCEncryptInit(mc_context *context, int AlgID, int cipherMode, int padding,
                         const unsigned char *key, const unsigned char *IV)
{
    CHECK_READY();
    return cipher_start(context, KIND_ENCRYPT, AlgID, cipherMode, padding, key, IV);
}

EXPORT int MCEncrypt(mc_context *context, const unsigned char *inbuf, int nBytesIn,
                     unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return cipher_update(context, KIND_ENCRYPT, inbuf, nBytesIn, outbuf, pnBytesOut);
}

EXPORT int MCEncryptFinal(mc_context *context, unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return cipher_finish(context, KIND_ENCRYPT, outbuf, pnBytesOut);
}

EXPORT int MCDecryptInit(mc_context *context, int AlgID, int cipherMode, int padding,
                         const unsigned char *key, const unsigned char *IV)
{
    CHECK_READY();
    return cipher_start(context, KIND_DECRYPT, AlgID, cipherMode, padding, key, IV);
}

EXPORT int MCDecrypt(mc_context *context, const unsigned char *inbuf, int nBytesIn,
                     unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return cipher_update(context, KIND_DECRYPT, inbuf, nBytesIn, outbuf, pnBytesOut);
}

EXPORT int MCDecryptFinal(mc_context *context, unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return cipher_finish(context, KIND_DECRYPT, outbuf, pnBytesOut);
}

EXPORT int MCHashInit(mc_context *context, int AlgID)
{
    CHECK_READY();
    return hash_start(context, KIND_HASH, (uint32_t)AlgID, NULL, 0);
}

EXPORT int MCHashUpdate(mc_context *context, const unsigned char *inbuf, int nBytesIn)
{
    CHECK_READY();
    return hash_update(context, KIND_HASH, inbuf, nBytesIn);
}

EXPORT int MCHashFinal(mc_context *context, unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return hash_finish(context, KIND_HASH, outbuf, pnBytesOut);
}

EXPORT int MCKeyedHashInit(mc_context *context, int AlgID, const unsigned char *key, int nKeyBytes)
{
    CHECK_READY();
    return hash_start(context, KIND_HMAC, (uint32_t)AlgID, key, nKeyBytes);
}

EXPORT int MCKeyedHashUpdate(mc_context *context, const unsigned char *inbuf, int nBytesIn)
{
    CHECK_READY();
    return hash_update(context, KIND_HMAC, inbuf, nBytesIn);
}

EXPORT int MCKeyedHashFinal(mc_context *context, unsigned char *outbuf, int *pnBytesOut)
{
    CHECK_READY();
    return hash_finish(context, KIND_HMAC, outbuf, pnBytesOut);
}

/*
 * Stand-in only, for tests: the one way past the licence check (licensed != 0), or back behind
 * it (licensed == 0). Licensing runs the self test first, as the engine does before it operates.
 */
EXPORT int StandInSetLicensed(int licensed)
{
    if (!licensed) {
        g_state = MC_STATE_UNLICENSED;
        return MC_ERROR_NONE;
    }
    g_state = MC_STATE_SELF_TEST;
    if (!self_test()) {
        g_state = MC_STATE_ERROR;
        return MC_ERROR_MISC;
    }
    g_state = MC_STATE_OPERATE;
    return MC_ERROR_NONE;
}
