/*
 * crypt32.c - a stand-in for Windows' Crypt32.dll and Advapi32.dll for this program under Mono
 * (loaded as libCrypt32.so, libCrypt32.DLL.so and libAdvapi32.so), on OpenSSL 3's libcrypto.
 * Written from the Declares that clsCert.vb calls; only those functions are here.
 *
 * A system store is the folder that Mono's X509Store uses for the CurrentUser store of the same
 * name ($XDG_CONFIG_HOME, else ~/.config, then .mono/certs/<name>): each certificate is a DER file
 * named as Mono names it, and its private key, if the store has one, is kept beside it as
 * <same name>.key (PEM), which Mono's store ignores. A memory store lives in memory only.
 * Key containers are empty marker files in ~/.crypt32/keysets. A serialized certificate is a
 * 12-byte header {32, 1, DER length} followed by the DER.
 *
 * Signatures follow the Declares as 64-bit Mono marshals them: VB Integer = int32_t,
 * VB Long = int64_t, IntPtr = intptr_t, Boolean = 32-bit BOOL, ByRef = pointer, a Structure
 * passed ByVal arrives by value. Failures set errno, which Mono hands to Err.LastDllError.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>
#include <openssl/pem.h>
#include <openssl/pkcs12.h>
#include <openssl/pkcs7.h>
#include <openssl/provider.h>
#include <openssl/x509v3.h>

#define ERROR_FILE_NOT_FOUND     2
#define ERROR_INVALID_DATA       13
#define ERROR_INVALID_PASSWORD   86
#define ERROR_MORE_DATA          234
#define NTE_BAD_UID              ((int)0x80090001)
#define NTE_BAD_SIGNATURE        ((int)0x80090006)
#define NTE_BAD_ALGID            ((int)0x80090008)
#define NTE_EXISTS               ((int)0x8009000F)
#define NTE_BAD_KEYSET           ((int)0x80090016)
#define CRYPT_E_NOT_FOUND        ((int)0x80092004)
#define CRYPT_E_NO_DECRYPT_CERT  ((int)0x8009200C)
#define CERT_STORE_PROV_MEMORY   2
#define CERT_CERT_PROP_ID        32
#define EXPORT_PRIVATE_KEYS      4
#define CRYPT_NEWKEYSET          0x8
#define CRYPT_DELETEKEYSET       0x10

typedef struct store STORE;
typedef struct {                    /* CERT_CONTEXT, then this stand-in's own fields */
    int32_t dwCertEncodingType;
    unsigned char *pbCertEncoded;
    int32_t cbCertEncoded;
    void *pCertInfo;
    STORE *hCertStore;
    X509 *x509;
    EVP_PKEY *key;                  /* NULL when the store holds no private key for it */
    char *file;                     /* its file in a system store */
    int refs;
} CTX;
struct store { char *dir; CTX **certs; int n, refs; };     /* dir NULL: a memory store */

typedef struct { int32_t cbData; unsigned char *pbData; } DATA_BLOB;
typedef struct { char *pszObjId; int32_t cbData, pbData; } ALGORITHM_IDENTIFIER;
typedef struct {
    int32_t cbSize, dwMsgEncodingType, hCryptProv;
    ALGORITHM_IDENTIFIER ContentEncryptionAlgorithm;
    int32_t pvEncryptionAuxInfo, dwFlags, dwInnerContentType;
} ENCRYPT_MESSAGE_PARA;
typedef struct {
    int32_t cbSize, dwMsgAndCertEncodingType, cCertStore;
    STORE **rghCertStore;
    int32_t dwFlags;
} DECRYPT_MESSAGE_PARA;
typedef struct {
    int32_t cbSize, dwMsgAndCertEncodingType;
    intptr_t hCryptProv, pfnGetSignerCertificate, pvGetArg;
} VERIFY_MESSAGE_PARA;

__attribute__((constructor)) static void load_providers(void)
{
    OSSL_PROVIDER_load(NULL, "legacy");     /* RC4, for messages that clsCert encrypted with it */
    OSSL_PROVIDER_load(NULL, "default");
}

static int fail(int code)
{
    errno = code;
    return 0;
}

/* The size-query convention: a NULL buffer asks for the size, a short one is ERROR_MORE_DATA.
 * Returns 0 or the error. */
static int give(const void *data, int len, unsigned char *out, int32_t *outlen)
{
    int room = *outlen;
    *outlen = len;
    if (!out)
        return 0;
    if (room < len)
        return ERROR_MORE_DATA;
    memcpy(out, data, len);
    return 0;
}

static char *utf8(const uint16_t *w)
{
    if (!w)
        return NULL;
    size_t n = 0;
    while (w[n])
        n++;
    size_t inleft = n * 2, outleft = n * 3 + 1;
    char *s = calloc(1, outleft), *in = (char *)w, *out = s;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");
    iconv(cd, &in, &inleft, &out, &outleft);
    iconv_close(cd);
    return s;
}

static void mkdirs(char *path)
{
    for (char *p = path + 1; *p; p++)
        if (*p == '/') {
            *p = 0;
            mkdir(path, 0700);
            *p = '/';
        }
    mkdir(path, 0700);
}

static char *key_file(const char *cert_file)
{
    char *k = strdup(cert_file);
    strcpy(k + strlen(k) - 4, ".key");
    return k;
}

static STORE *store_new(char *dir)
{
    STORE *s = calloc(1, sizeof *s);
    s->dir = dir;
    s->refs = 1;
    return s;
}

static void store_release(STORE *s)
{
    if (--s->refs)
        return;
    free(s->certs);
    free(s->dir);
    free(s);
}

static void ctx_release(CTX *c)
{
    if (!c || --c->refs)
        return;
    X509_free(c->x509);
    EVP_PKEY_free(c->key);
    OPENSSL_free(c->pbCertEncoded);
    free(c->file);
    store_release(c->hCertStore);
    free(c);
}

/* Appends a context for the certificate (and key) to the store and returns it. */
static CTX *store_put(STORE *s, X509 *x, EVP_PKEY *key)
{
    CTX *c = calloc(1, sizeof *c);
    c->dwCertEncodingType = 1;      /* X509_ASN_ENCODING */
    c->cbCertEncoded = i2d_X509(x, &c->pbCertEncoded);
    c->hCertStore = s;
    s->refs++;
    X509_up_ref(x);
    c->x509 = x;
    if (key)
        EVP_PKEY_up_ref(key);
    c->key = key;
    c->refs = 1;
    s->certs = realloc(s->certs, (s->n + 1) * sizeof *s->certs);
    s->certs[s->n++] = c;
    return c;
}

static void store_drop(STORE *s, int i)
{
    if (s->certs[i]->file) {
        char *k = key_file(s->certs[i]->file);
        unlink(s->certs[i]->file);
        unlink(k);
        free(k);
    }
    ctx_release(s->certs[i]);
    s->n--;
    memmove(s->certs + i, s->certs + i + 1, (s->n - i) * sizeof *s->certs);
}

/* The file name Mono's X509Store gives a certificate: "ski-" + hex of the subject key identifier
 * and of the serial number's DER content bytes reversed (as Mono holds it), or, without a key
 * identifier, "tbp-" + hex of the SHA-1 thumbprint. */
static char *cert_file(const STORE *s, X509 *x)
{
    const ASN1_OCTET_STRING *ski = X509_get0_subject_key_id(x);
    unsigned char md[20], *der = NULL;
    int n = ski ? ASN1_STRING_length(ski) : 20;
    int len = ski ? i2d_ASN1_INTEGER(X509_get_serialNumber(x), &der) : 0;
    const unsigned char *id = ski ? ASN1_STRING_get0_data(ski) : md;
    char *f = malloc(strlen(s->dir) + 2 * (n + len) + 16);
    char *p = f + sprintf(f, "%s/%s-", s->dir, ski ? "ski" : "tbp");
    if (!ski)
        X509_digest(x, EVP_sha1(), md, NULL);
    for (int i = 0; i < n; i++)
        p += sprintf(p, "%02X", id[i]);
    for (int i = len - 1; i >= 2; i--)     /* der[0..1]: tag and short-form length */
        p += sprintf(p, "%02X", der[i]);
    strcpy(p, ".cer");
    OPENSSL_free(der);
    return f;
}

/* Adds the certificate (and key) to the store, replacing the same certificate; a system store
 * writes its files. Returns the store's context. */
static CTX *store_add(STORE *s, X509 *x, EVP_PKEY *key)
{
    for (int i = 0; i < s->n; i++)
        if (!X509_cmp(s->certs[i]->x509, x))
            store_drop(s, i--);
    CTX *c = store_put(s, x, key);
    if (!s->dir)
        return c;
    c->file = cert_file(s, x);
    FILE *f = fopen(c->file, "wb");
    if (f) {
        fwrite(c->pbCertEncoded, 1, c->cbCertEncoded, f);
        fclose(f);
    }
    char *k = key_file(c->file);
    int fd = key ? open(k, O_WRONLY | O_CREAT | O_TRUNC, 0600) : -1;
    if (fd >= 0 && (f = fdopen(fd, "w"))) {
        PEM_write_PrivateKey(f, key, NULL, NULL, 0, NULL, NULL);
        fclose(f);
    }
    free(k);
    return c;
}

static char *store_dir(const char *name)
{
    const char *config = getenv("XDG_CONFIG_HOME"), *home = getenv("HOME");
    char *d = malloc(strlen(config ? config : home) + strlen(name) + 32);
    sprintf(d, config ? "%s/.mono/certs/%s" : "%s/.config/.mono/certs/%s", config ? config : home, name);
    return d;
}

int64_t CertOpenSystemStoreA(intptr_t hProv, const char *szSubsystemProtocol)
{
    STORE *s = store_new(store_dir(szSubsystemProtocol));
    mkdirs(s->dir);
    DIR *d = opendir(s->dir);
    if (!d) {
        store_release(s);
        return fail(ERROR_FILE_NOT_FOUND);
    }
    for (struct dirent *e; (e = readdir(d));) {
        size_t n = strlen(e->d_name);
        if (n < 5 || strcmp(e->d_name + n - 4, ".cer"))
            continue;
        char *f = malloc(strlen(s->dir) + n + 2), *k;
        sprintf(f, "%s/%s", s->dir, e->d_name);
        BIO *b = BIO_new_file(f, "rb");
        X509 *x = b ? d2i_X509_bio(b, NULL) : NULL;
        BIO_free(b);
        b = BIO_new_file(k = key_file(f), "r");
        EVP_PKEY *key = b ? PEM_read_bio_PrivateKey(b, NULL, NULL, NULL) : NULL;
        BIO_free(b);
        free(k);
        if (x)
            store_put(s, x, key)->file = f;
        else
            free(f);
        X509_free(x);
        EVP_PKEY_free(key);
    }
    closedir(d);
    return (intptr_t)s;
}

intptr_t CertOpenStore(intptr_t lpszStoreProvider, int32_t dwMsgAndCertEncodingType, intptr_t hCryptProv,
                       int32_t dwFlags, intptr_t pvPara)
{
    if (lpszStoreProvider != CERT_STORE_PROV_MEMORY)
        return fail(ERROR_FILE_NOT_FOUND);
    return (intptr_t)store_new(NULL);
}

int64_t CertCloseStore(STORE *hCertStore, int32_t dwFlags)
{
    for (int i = 0; i < hCertStore->n; i++)
        ctx_release(hCertStore->certs[i]);
    hCertStore->n = 0;
    store_release(hCertStore);
    return 1;
}

int32_t CertUnregisterSystemStore(const uint16_t *pvSystemStore, int32_t dwFlags)
{
    char *name = utf8(pvSystemStore), *dir = store_dir(name);
    DIR *d = opendir(dir);
    for (struct dirent *e; d && (e = readdir(d));) {
        char *f = malloc(strlen(dir) + strlen(e->d_name) + 2);
        sprintf(f, "%s/%s", dir, e->d_name);
        unlink(f);
        free(f);
    }
    if (d)
        closedir(d);
    int r = rmdir(dir), err = errno;
    free(name);
    free(dir);
    return r ? fail(err) : 1;
}

intptr_t CertFindCertificateInStore(STORE *hCertStore, int32_t dwCertEncodingType, int32_t dwFindFlags,
                                    int32_t dwFindType, const char *pvFindPara, CTX *pPrevCertContext)
{
    STORE *s = hCertStore;
    for (int i = 0; i < s->n; i++) {
        BIO *b = BIO_new(BIO_s_mem());
        char *subject;
        X509_NAME_print_ex(b, X509_get_subject_name(s->certs[i]->x509), 0,
                           XN_FLAG_SEP_CPLUS_SPC | XN_FLAG_FN_SN | ASN1_STRFLGS_UTF8_CONVERT);
        BIO_write(b, "", 1);
        BIO_get_mem_data(b, &subject);
        int hit = strcasestr(subject, pvFindPara) != NULL;
        BIO_free(b);
        if (hit) {
            s->certs[i]->refs++;
            return (intptr_t)s->certs[i];
        }
    }
    return fail(CRYPT_E_NOT_FOUND);
}

int32_t CertAddCertificateContextToStore(STORE *hCertStore, CTX *pCertContext, int32_t dwAddDisposition,
                                         CTX **ppStoreContext)
{
    CTX *c = store_add(hCertStore, pCertContext->x509, pCertContext->key);
    if (ppStoreContext) {
        c->refs++;
        *ppStoreContext = c;
    }
    return 1;
}

/* Removes the certificate from the store of the context and frees the context. */
int32_t CertDeleteCertificateFromStore(CTX *pCertContext)
{
    STORE *s = pCertContext->hCertStore;
    int i = 0;
    while (i < s->n && X509_cmp(s->certs[i]->x509, pCertContext->x509))
        i++;
    int found = i < s->n;
    if (found)
        store_drop(s, i);
    ctx_release(pCertContext);
    return found ? 1 : fail(CRYPT_E_NOT_FOUND);
}

CTX *CertDuplicateCertificateContext(CTX *pCertContext)
{
    pCertContext->refs++;
    return pCertContext;
}

int64_t CertFreeCertificateContext(CTX *pCertContext)
{
    ctx_release(pCertContext);
    return 1;
}

int64_t CertSerializeCertificateStoreElement(int64_t pCertContext, int64_t dwFlags, unsigned char *pbElement,
                                             int64_t *pcbElement)
{
    CTX *c = (CTX *)(intptr_t)pCertContext;
    uint32_t head[3] = { CERT_CERT_PROP_ID, 1, c->cbCertEncoded };
    int64_t room = *pcbElement;
    *pcbElement = 12 + c->cbCertEncoded;
    if (!pbElement)
        return 1;
    if (room < *pcbElement)
        return fail(ERROR_MORE_DATA);
    memcpy(pbElement, head, 12);
    memcpy(pbElement + 12, c->pbCertEncoded, c->cbCertEncoded);
    return 1;
}

int32_t CertAddSerializedElementToStore(STORE *hCertStore, const unsigned char *pbElement, int32_t cbElement,
                                        int32_t dwAddDisposition, int32_t dwFlags, int32_t dwContextTypeFlags,
                                        int32_t *pdwContextType, CTX **ppvContext)
{
    uint32_t head[3] = { 0 };
    const unsigned char *p = pbElement + 12;
    X509 *x = NULL;
    if (cbElement >= 12)
        memcpy(head, pbElement, 12);
    if (head[0] != CERT_CERT_PROP_ID || head[2] != (uint32_t)cbElement - 12 || !(x = d2i_X509(NULL, &p, head[2])))
        return fail(ERROR_INVALID_DATA);
    CTX *c = store_add(hCertStore, x, NULL);
    X509_free(x);
    if (pdwContextType)
        *pdwContextType = 1;        /* CERT_STORE_CERTIFICATE_CONTEXT */
    if (ppvContext) {
        c->refs++;
        *ppvContext = c;
    }
    return 1;
}

int64_t CryptEncryptMessage(ENCRYPT_MESSAGE_PARA pEncryptPara, int32_t cRecipientCert, CTX **rgpRecipientCert,
                            const unsigned char *pbToBeEncrypted, int32_t cbToBeEncrypted,
                            unsigned char *pbEncryptedBlob, int32_t *pcbEncryptedBlob)
{
    EVP_CIPHER *cipher = EVP_CIPHER_fetch(NULL, pEncryptPara.ContentEncryptionAlgorithm.pszObjId, NULL);
    STACK_OF(X509) *certs = sk_X509_new_null();
    BIO *in = BIO_new_mem_buf(pbToBeEncrypted, cbToBeEncrypted);
    for (int i = 0; i < cRecipientCert; i++)
        sk_X509_push(certs, rgpRecipientCert[i]->x509);
    PKCS7 *p7 = cipher ? PKCS7_encrypt(certs, in, cipher, PKCS7_BINARY) : NULL;
    unsigned char *der = NULL;
    int len = p7 ? i2d_PKCS7(p7, &der) : 0;
    int err = len > 0 ? give(der, len, pbEncryptedBlob, pcbEncryptedBlob) : NTE_BAD_ALGID;
    OPENSSL_free(der);
    PKCS7_free(p7);
    BIO_free(in);
    sk_X509_free(certs);
    EVP_CIPHER_free(cipher);
    return err ? fail(err) : 1;
}

/* Decrypts with the private key of the first recipient certificate found in the para's stores. */
int64_t CryptDecryptMessage(DECRYPT_MESSAGE_PARA pDecryptPara, const unsigned char *pbEncryptedBlob,
                            int32_t cbEncryptedBlob, unsigned char *pbDecrypted, int32_t *pcbDecrypted,
                            intptr_t ppXchgCert)
{
    const unsigned char *p = pbEncryptedBlob;
    PKCS7 *p7 = p ? d2i_PKCS7(NULL, &p, cbEncryptedBlob) : NULL;
    BIO *out = BIO_new(BIO_s_mem());
    int done = 0;
    for (int i = 0; p7 && i < pDecryptPara.cCertStore; i++)
        for (int j = 0; !done && j < pDecryptPara.rghCertStore[i]->n; j++) {
            CTX *c = pDecryptPara.rghCertStore[i]->certs[j];
            done = c->key && PKCS7_decrypt(p7, c->key, c->x509, out, 0);
        }
    char *data;
    long len = BIO_get_mem_data(out, &data);
    int err = !p7 ? ERROR_INVALID_DATA : !done ? CRYPT_E_NO_DECRYPT_CERT : give(data, len, pbDecrypted, pcbDecrypted);
    BIO_free(out);
    PKCS7_free(p7);
    return err ? fail(err) : 1;
}

/* Checks the signature with the signer certificate the message carries (no chain check). */
int64_t CryptVerifyMessageSignature(VERIFY_MESSAGE_PARA pVerifyPara, int32_t dwSignerIndex,
                                    const unsigned char *pbSignedBlob, int32_t cbSignedBlob,
                                    unsigned char *pbDecoded, int32_t *pcbDecoded, intptr_t ppSignerCert)
{
    const unsigned char *p = pbSignedBlob;
    PKCS7 *p7 = p ? d2i_PKCS7(NULL, &p, cbSignedBlob) : NULL;
    BIO *out = BIO_new(BIO_s_mem());
    int ok = p7 && PKCS7_verify(p7, NULL, NULL, NULL, out, PKCS7_NOVERIFY);
    char *data;
    long len = BIO_get_mem_data(out, &data);
    int err = ok ? give(data, len, pbDecoded, pcbDecoded) : NTE_BAD_SIGNATURE;
    BIO_free(out);
    PKCS7_free(p7);
    return err ? fail(err) : 1;
}

static PKCS12 *pfx(const DATA_BLOB *blob)
{
    const unsigned char *p = blob->pbData;
    return d2i_PKCS12(NULL, &p, blob->cbData);
}

int64_t PFXIsPFXBlob(DATA_BLOB *pPfx)
{
    PKCS12 *p12 = pfx(pPfx);
    int ok = p12 != NULL;
    PKCS12_free(p12);
    return ok ? 1 : fail(ERROR_INVALID_DATA);
}

int64_t PFXVerifyPassword(DATA_BLOB *pPfx, const uint16_t *szPassword, int32_t dwFlags)
{
    PKCS12 *p12 = pfx(pPfx);
    char *pass = utf8(szPassword);
    int ok = p12 && PKCS12_verify_mac(p12, pass, -1);
    PKCS12_free(p12);
    free(pass);
    return ok ? 1 : fail(ERROR_INVALID_PASSWORD);
}

/* A memory store with the PFX's certificate and its key, and any other certificates in it. */
int64_t PFXImportCertStore(DATA_BLOB *pPfx, const uint16_t *szPassword, intptr_t dwFlags)
{
    PKCS12 *p12 = pfx(pPfx);
    char *pass = utf8(szPassword);
    EVP_PKEY *key = NULL;
    X509 *x = NULL;
    STACK_OF(X509) *ca = NULL;
    int ok = p12 && PKCS12_parse(p12, pass, &key, &x, &ca);
    STORE *s = ok ? store_new(NULL) : NULL;
    if (ok && x)
        store_put(s, x, key);
    for (int i = 0; ok && i < sk_X509_num(ca); i++)
        store_put(s, sk_X509_value(ca, i), NULL);
    EVP_PKEY_free(key);
    X509_free(x);
    sk_X509_pop_free(ca, X509_free);
    PKCS12_free(p12);
    free(pass);
    return ok ? (intptr_t)s : fail(ERROR_INVALID_PASSWORD);
}

/* A PFX of the store: its first certificate with a key (else its first), with that key, and the
 * other certificates. */
int64_t PFXExportCertStoreEx(STORE *hStore, DATA_BLOB *pPFX, const uint16_t *szPassword, intptr_t pvPara,
                             int32_t dwFlags)
{
    int m = 0;
    while (m < hStore->n && !hStore->certs[m]->key)
        m++;
    m = m < hStore->n ? m : 0;
    STACK_OF(X509) *ca = sk_X509_new_null();
    for (int i = 0; i < hStore->n; i++)
        if (i != m)
            sk_X509_push(ca, hStore->certs[i]->x509);
    char *pass = utf8(szPassword);
    CTX *c = hStore->n ? hStore->certs[m] : NULL;
    PKCS12 *p12 = c ? PKCS12_create(pass, NULL, dwFlags & EXPORT_PRIVATE_KEYS ? c->key : NULL, c->x509, ca,
                                    0, 0, 0, 0, 0) : NULL;
    unsigned char *der = NULL;
    int len = p12 ? i2d_PKCS12(p12, &der) : 0;
    int err = len > 0 ? give(der, len, pPFX->pbData, &pPFX->cbData) : CRYPT_E_NOT_FOUND;
    OPENSSL_free(der);
    PKCS12_free(p12);
    free(pass);
    sk_X509_free(ca);
    return err ? fail(err) : 1;
}

/* Key containers: open (the default when the name is NULL), create with CRYPT_NEWKEYSET, delete
 * with CRYPT_DELETEKEYSET. Provider handles are small numbers. */
int32_t CryptAcquireContextA(intptr_t *phProv, const char *pszContainer, const char *pszProvider,
                             int32_t dwProvType, int32_t dwFlags)
{
    static intptr_t last;
    const char *home = getenv("HOME"), *name = pszContainer ? pszContainer : "default";
    char *f = malloc(strlen(home) + strlen(name) + 32);
    sprintf(f, "%s/.crypt32/keysets", home);
    mkdirs(f);
    sprintf(f + strlen(f), "/%s", name);
    int exists = access(f, F_OK) == 0, err = 0;
    if (dwFlags & CRYPT_DELETEKEYSET)
        err = unlink(f) ? NTE_BAD_KEYSET : 0;
    else if (dwFlags & CRYPT_NEWKEYSET)
        err = exists ? NTE_EXISTS : close(open(f, O_WRONLY | O_CREAT, 0600)) ? NTE_BAD_KEYSET : 0;
    else if (!exists)
        err = NTE_BAD_KEYSET;
    free(f);
    if (err)
        return fail(err);
    if (!(dwFlags & CRYPT_DELETEKEYSET))
        *phProv = ++last;
    return 1;
}

int32_t CryptReleaseContext(intptr_t hProv, int32_t dwFlags)
{
    return hProv ? 1 : fail(NTE_BAD_UID);
}
