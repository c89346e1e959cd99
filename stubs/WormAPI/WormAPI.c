/*
 * Stand-in for WormAPI.dll, the native library of the TSE (the signing module of German cash
 * registers). It is not the device and signs nothing for real: it keeps one module per process
 * in memory, whose state outlives worm_cleanup, and answers every worm_* call that
 * TSEDLLAccess imports from that state. Signatures, serial number and public key are hashes
 * (FNV-1a), not cryptography. WormAPI.targets builds it with gcc into libWormAPI.so beside the
 * assemblies that load it.
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum {
    WORM_OK = 0,
    WORM_ERROR_PARAMETER = 1,
    WORM_ERROR_MOUNT_POINT = 2,
    WORM_ERROR_NOT_INITIALIZED = 3,
    WORM_ERROR_ALREADY_INITIALIZED = 4,
    WORM_ERROR_DECOMMISSIONED = 5,
    WORM_ERROR_INTERFACE_INACTIVE = 6,
    WORM_ERROR_NO_VALID_TIME = 7,
    WORM_ERROR_CLIENT_NOT_REGISTERED = 8,
    WORM_ERROR_CLIENT_REGISTERED = 9,
    WORM_ERROR_TOO_MANY_CLIENTS = 10,
    WORM_ERROR_UNKNOWN_TRANSACTION = 11,
    WORM_ERROR_AUTHENTICATION = 12,
    WORM_ERROR_BLOCKED = 13,
    WORM_ERROR_NOT_LOGGED_IN = 14,
    WORM_ERROR_EXPORT_ABORTED = 15,
    WORM_ERROR_BUFFER_TOO_SMALL = 16
};

enum { USER_ADMIN = 1, USER_TIME_ADMIN = 2 };

#define MAX_CLIENTS 16
#define CLIENT_ID_SIZE 31
#define RETRIES 3
#define PUK_LENGTH 6
#define PIN_LENGTH 5
#define MAX_SIGNATURES 20000000u
#define SELF_TEST_INTERVAL (25 * 3600)
#define CERTIFICATE_VALIDITY (5ull * 365 * 24 * 3600)
#define SERIAL_SIZE 32
#define PUBLIC_KEY_SIZE 64
#define SIGNATURE_SIZE 64
#define EXPORT_CHUNK 512

typedef struct {
    uint64_t number;
    char client[CLIENT_ID_SIZE];
    int finished;
} Transaction;

typedef struct {
    unsigned char *data;
    size_t length;
} Entry;

/* The module. Only worm_tse_factoryReset makes it new again. */
static struct {
    int initialized, decommissioned, selfTestPassed, ctssInterfaceActive, validTime;
    unsigned char seed[256];
    size_t seedLength;
    char puk[PUK_LENGTH + 1], adminPin[PIN_LENGTH + 1], timeAdminPin[PIN_LENGTH + 1];
    int pukRetries, adminPinRetries, timeAdminPinRetries;
    char clients[MAX_CLIENTS][CLIENT_ID_SIZE];
    int clientCount;
    Transaction *transactions;
    size_t transactionCount;
    Entry *entries;
    size_t entryCount;
    uint64_t signatureCounter;
    uint64_t timeSet;
    time_t clockAtTimeSet, setupAt, selfTestAt;
    int keepAliveInterval;
} device;

/* Firmware images taken; each one raises the software version, and a factory reset keeps it. */
static uint32_t firmwareUpdates;

/* One opened connection: who is logged in on it. */
typedef struct {
    int admin, timeAdmin;
} WormContext;

typedef struct {
    uint64_t transactionNumber, signatureCounter, logTime;
    unsigned char signature[SIGNATURE_SIZE];
    unsigned char serialNumber[SERIAL_SIZE];
} WormTransactionResponse;

typedef struct {
    int ctssInterfaceActive, decommissioned, initialized, validTime, selfTestPassed;
    unsigned char publicKey[PUBLIC_KEY_SIZE], serialNumber[SERIAL_SIZE];
    uint64_t certificateExpiration, tarExportSize;
    uint32_t createdSignatures, remainingSignatures, softwareVersion, timeUntilNextSelfTest;
} WormInfo;

/* The client list as TSEDLLAccess declares it: a count, then ids in zero-padded slots. */
typedef struct {
    int amount;
    char clientIds[MAX_CLIENTS * CLIENT_ID_SIZE];
} WormRegisteredClients;

typedef int (*WormExportTarCallback)(const unsigned char *chunk, unsigned int chunkLength, void *callbackData);

#define FNV_OFFSET 0xcbf29ce484222325ull

static uint64_t fnv(uint64_t hash, const void *data, size_t length)
{
    const unsigned char *p = data;
    while (length--) {
        hash ^= *p++;
        hash *= 0x100000001b3ull;
    }
    return hash;
}

static uint64_t fnvText(uint64_t hash, const char *text)
{
    return fnv(hash, text, strlen(text));
}

/* Fills out with bytes derived from hash. */
static void expand(unsigned char *out, size_t length, uint64_t hash)
{
    for (uint64_t i = 0; i < length; i++) {
        uint64_t block = fnv(hash, &i, sizeof i);
        out[i] = (unsigned char)(block >> (8 * (i % 8)));
    }
}

static void serialNumber(unsigned char *out)
{
    expand(out, SERIAL_SIZE, fnv(fnvText(FNV_OFFSET, "serial"), device.seed, device.seedLength));
}

static void publicKey(unsigned char *out)
{
    expand(out, PUBLIC_KEY_SIZE, fnv(fnvText(FNV_OFFSET, "public key"), device.seed, device.seedLength));
}

static uint64_t logTime(void)
{
    return device.timeSet + (uint64_t)(time(NULL) - device.clockAtTimeSet);
}

static void hex(char *out, const unsigned char *data, size_t length)
{
    for (size_t i = 0; i < length; i++)
        sprintf(out + 2 * i, "%02X", data[i]);
}

static int validClientId(const char *id)
{
    return id != NULL && id[0] != '\0' && strlen(id) < CLIENT_ID_SIZE;
}

static int findClient(const char *id)
{
    for (int i = 0; id != NULL && i < device.clientCount; i++)
        if (strcmp(device.clients[i], id) == 0)
            return i;
    return -1;
}

static void addClient(const char *id)
{
    memset(device.clients[device.clientCount], 0, CLIENT_ID_SIZE);
    strcpy(device.clients[device.clientCount++], id);
}

static int matches(const char *stored, const unsigned char *given, int length)
{
    return given != NULL && length == (int)strlen(stored) && memcmp(stored, given, length) == 0;
}

/* Checks a secret against its retry counter: a wrong one costs a retry, a right one gives all back. */
static int verify(const char *stored, int *retries, const unsigned char *given, int length, int *remaining)
{
    int status = WORM_OK;
    if (*retries == 0)
        status = WORM_ERROR_BLOCKED;
    else if (matches(stored, given, length))
        *retries = RETRIES;
    else {
        (*retries)--;
        status = WORM_ERROR_AUTHENTICATION;
    }
    *remaining = *retries;
    return status;
}

static void store(const unsigned char *data, size_t length)
{
    device.entries = realloc(device.entries, (device.entryCount + 1) * sizeof(Entry));
    Entry *entry = &device.entries[device.entryCount++];
    entry->data = malloc(length);
    memcpy(entry->data, data, length);
    entry->length = length;
}

static void deleteEntries(void)
{
    for (size_t i = 0; i < device.entryCount; i++)
        free(device.entries[i].data);
    free(device.entries);
    device.entries = NULL;
    device.entryCount = 0;
}

static Transaction *findTransaction(const char *clientId, uint64_t number)
{
    for (size_t i = 0; i < device.transactionCount; i++) {
        Transaction *t = &device.transactions[i];
        if (t->number == number && strcmp(t->client, clientId) == 0 && !t->finished)
            return t;
    }
    return NULL;
}

/* Signs one transaction step, fills the response and keeps the signed message as an entry. */
static void sign(const char *operation, const char *clientId, uint64_t number, const unsigned char *data,
                 uint64_t dataLength, const char *processType, WormTransactionResponse *response)
{
    WormTransactionResponse r;
    r.transactionNumber = number;
    r.signatureCounter = ++device.signatureCounter;
    r.logTime = logTime();
    serialNumber(r.serialNumber);
    uint64_t hash = fnv(FNV_OFFSET, r.serialNumber, SERIAL_SIZE);
    hash = fnv(hash, &r.signatureCounter, sizeof r.signatureCounter);
    hash = fnv(hash, &number, sizeof number);
    hash = fnvText(hash, processType);
    hash = fnv(hash, data, dataLength);
    expand(r.signature, SIGNATURE_SIZE, hash);
    if (response)
        *response = r;

    char head[160 + CLIENT_ID_SIZE], signature[2 * SIGNATURE_SIZE + 1];
    int headLength = snprintf(head, sizeof head, "%s;%s;%llu;%llu;%llu;", operation, clientId,
                              (unsigned long long)number, (unsigned long long)r.signatureCounter,
                              (unsigned long long)r.logTime);
    hex(signature, r.signature, SIGNATURE_SIZE);
    size_t typeLength = strlen(processType), length = headLength + typeLength + 1 + dataLength + 1 + 2 * SIGNATURE_SIZE + 1;
    unsigned char *message = malloc(length), *p = message;
    memcpy(p, head, headLength), p += headLength;
    memcpy(p, processType, typeLength), p += typeLength;
    *p++ = ';';
    if (dataLength)
        memcpy(p, data, dataLength), p += dataLength;
    *p++ = ';';
    memcpy(p, signature, 2 * SIGNATURE_SIZE), p += 2 * SIGNATURE_SIZE;
    *p = '\n';
    store(message, length);
    free(message);
}

/* What every transaction step needs of the module and the client. */
static int transactionAllowed(const char *clientId)
{
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (device.decommissioned)
        return WORM_ERROR_DECOMMISSIONED;
    if (!device.ctssInterfaceActive)
        return WORM_ERROR_INTERFACE_INACTIVE;
    if (!device.validTime)
        return WORM_ERROR_NO_VALID_TIME;
    if (findClient(clientId) < 0)
        return WORM_ERROR_CLIENT_NOT_REGISTERED;
    return WORM_OK;
}

/* What the management calls need: a set-up module and an admin logged in on this context. */
static int adminAllowed(WormContext *context)
{
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (!context->admin)
        return WORM_ERROR_NOT_LOGGED_IN;
    return WORM_OK;
}

int worm_init(WormContext **context, const char *mountPoint)
{
    *context = NULL;
    if (mountPoint == NULL || strlen(mountPoint) != 2 || !isalpha((unsigned char)mountPoint[0]) || mountPoint[1] != ':')
        return WORM_ERROR_MOUNT_POINT;
    *context = calloc(1, sizeof(WormContext));
    return WORM_OK;
}

int worm_cleanup(WormContext *context)
{
    free(context);
    return WORM_OK;
}

const char *worm_getVersion(void)
{
    return "WormAPI stand-in 1.0";
}

const char *worm_logTimeFormat(void)
{
    return "unixTime";
}

const char *worm_signatureAlgorithm(void)
{
    return "stand-in FNV-1a hash (no signature)";
}

int worm_keepalive_configure(WormContext *context, int intervalInSeconds)
{
    if (intervalInSeconds < 0)
        return WORM_ERROR_PARAMETER;
    device.keepAliveInterval = intervalInSeconds;
    return WORM_OK;
}

static int userPin(int id, char **pin, int **retries)
{
    if (id == USER_ADMIN)
        *pin = device.adminPin, *retries = &device.adminPinRetries;
    else if (id == USER_TIME_ADMIN)
        *pin = device.timeAdminPin, *retries = &device.timeAdminPinRetries;
    else
        return WORM_ERROR_PARAMETER;
    return WORM_OK;
}

int worm_user_login(WormContext *context, int id, const unsigned char *pin, int pinLength, int *remainingRetries)
{
    char *stored;
    int *retries;
    *remainingRetries = 0;
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (userPin(id, &stored, &retries) != WORM_OK)
        return WORM_ERROR_PARAMETER;
    int status = verify(stored, retries, pin, pinLength, remainingRetries);
    if (id == USER_ADMIN)
        context->admin = status == WORM_OK;
    else
        context->timeAdmin = status == WORM_OK;
    return status;
}

int worm_tse_setup(WormContext *context, const unsigned char *credentialSeed, int credentialSeedLength,
                   const unsigned char *adminPuk, int adminPukLength, const unsigned char *adminPin, int adminPinLength,
                   const unsigned char *timeAdminPin, int timeAdminPinLength, const char *clientId)
{
    if (device.initialized)
        return WORM_ERROR_ALREADY_INITIALIZED;
    if (credentialSeedLength <= 0 || credentialSeedLength > (int)sizeof device.seed || adminPukLength != PUK_LENGTH
        || adminPinLength != PIN_LENGTH || timeAdminPinLength != PIN_LENGTH || !validClientId(clientId))
        return WORM_ERROR_PARAMETER;
    memcpy(device.seed, credentialSeed, credentialSeedLength);
    device.seedLength = credentialSeedLength;
    memcpy(device.puk, adminPuk, PUK_LENGTH);
    memcpy(device.adminPin, adminPin, PIN_LENGTH);
    memcpy(device.timeAdminPin, timeAdminPin, PIN_LENGTH);
    device.pukRetries = device.adminPinRetries = device.timeAdminPinRetries = RETRIES;
    addClient(clientId);
    device.initialized = 1;
    device.setupAt = time(NULL);
    return WORM_OK;
}

int worm_tse_runSelfTest(WormContext *context, const char *clientId)
{
    if (findClient(clientId) < 0)
        return WORM_ERROR_CLIENT_NOT_REGISTERED;
    device.selfTestPassed = device.ctssInterfaceActive = 1;
    device.selfTestAt = time(NULL);
    return WORM_OK;
}

int worm_tse_updateTime(WormContext *context, uint64_t timestamp)
{
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (device.decommissioned)
        return WORM_ERROR_DECOMMISSIONED;
    if (!context->admin && !context->timeAdmin)
        return WORM_ERROR_NOT_LOGGED_IN;
    device.timeSet = timestamp;
    device.clockAtTimeSet = time(NULL);
    device.validTime = 1;
    return WORM_OK;
}

WormTransactionResponse *worm_transaction_response_new(WormContext *context)
{
    return calloc(1, sizeof(WormTransactionResponse));
}

void worm_transaction_response_free(WormTransactionResponse *response)
{
    free(response);
}

uint64_t worm_transaction_response_transactionNumber(WormTransactionResponse *r) { return r->transactionNumber; }
uint64_t worm_transaction_response_signatureCounter(WormTransactionResponse *r) { return r->signatureCounter; }
uint64_t worm_transaction_response_logTime(WormTransactionResponse *r) { return r->logTime; }

void worm_transaction_response_signature(WormTransactionResponse *r, const unsigned char **signature, uint64_t *length)
{
    *signature = r->signature;
    *length = SIGNATURE_SIZE;
}

void worm_transaction_response_serialNumber(WormTransactionResponse *r, const unsigned char **serial, uint64_t *length)
{
    *serial = r->serialNumber;
    *length = SERIAL_SIZE;
}

int worm_transaction_start(WormContext *context, const char *clientId, const unsigned char *processData,
                           uint64_t processDataLength, const char *processType, WormTransactionResponse *response)
{
    int status = transactionAllowed(clientId);
    if (status != WORM_OK)
        return status;
    uint64_t number = device.transactionCount + 1;
    device.transactions = realloc(device.transactions, number * sizeof(Transaction));
    Transaction *t = &device.transactions[device.transactionCount++];
    t->number = number;
    strcpy(t->client, clientId);
    t->finished = 0;
    sign("start", clientId, number, processData, processDataLength, processType ? processType : "", response);
    return WORM_OK;
}

static int transactionStep(const char *operation, const char *clientId, uint64_t number, const unsigned char *processData,
                           uint64_t processDataLength, const char *processType, WormTransactionResponse *response)
{
    int status = transactionAllowed(clientId);
    if (status != WORM_OK)
        return status;
    Transaction *t = findTransaction(clientId, number);
    if (t == NULL)
        return WORM_ERROR_UNKNOWN_TRANSACTION;
    t->finished = strcmp(operation, "finish") == 0;
    sign(operation, clientId, number, processData, processDataLength, processType ? processType : "", response);
    return WORM_OK;
}

int worm_transaction_update(WormContext *context, const char *clientId, uint64_t transactionNumber, const unsigned char *processData,
                            uint64_t processDataLength, const char *processType, WormTransactionResponse *response)
{
    return transactionStep("update", clientId, transactionNumber, processData, processDataLength, processType, response);
}

int worm_transaction_finish(WormContext *context, const char *clientId, uint64_t transactionNumber, const unsigned char *processData,
                            uint64_t processDataLength, const char *processType, WormTransactionResponse *response)
{
    return transactionStep("finish", clientId, transactionNumber, processData, processDataLength, processType, response);
}

WormInfo *worm_info_new(WormContext *context)
{
    return calloc(1, sizeof(WormInfo));
}

void worm_info_free(WormInfo *info)
{
    free(info);
}

int worm_info_refresh(WormInfo *info)
{
    info->ctssInterfaceActive = device.ctssInterfaceActive;
    info->decommissioned = device.decommissioned;
    info->initialized = device.initialized;
    info->validTime = device.validTime;
    info->selfTestPassed = device.selfTestPassed;
    publicKey(info->publicKey);
    serialNumber(info->serialNumber);
    info->certificateExpiration = device.initialized ? (uint64_t)device.setupAt + CERTIFICATE_VALIDITY : 0;
    info->createdSignatures = (uint32_t)device.signatureCounter;
    info->remainingSignatures = MAX_SIGNATURES - (uint32_t)device.signatureCounter;
    info->softwareVersion = 0x00010000u + firmwareUpdates;
    long sinceSelfTest = (long)(time(NULL) - device.selfTestAt);
    info->timeUntilNextSelfTest = device.selfTestPassed && sinceSelfTest < SELF_TEST_INTERVAL ? (uint32_t)(SELF_TEST_INTERVAL - sinceSelfTest) : 0;
    info->tarExportSize = 0;
    for (size_t i = 0; i < device.entryCount; i++)
        info->tarExportSize += device.entries[i].length;
    return WORM_OK;
}

int worm_info_isCtssInterfaceActive(WormInfo *info) { return info->ctssInterfaceActive; }
int worm_info_isDecommissioned(WormInfo *info) { return info->decommissioned; }
int worm_info_isInitialized(WormInfo *info) { return info->initialized; }
int worm_info_hasValidTime(WormInfo *info) { return info->validTime; }
int worm_info_hasPassedSelfTest(WormInfo *info) { return info->selfTestPassed; }
int worm_info_isDevelopmentFirmware(WormInfo *info) { return 1; }
uint64_t worm_info_certificateExpirationDate(WormInfo *info) { return info->certificateExpiration; }
uint32_t worm_info_createdSignatures(WormInfo *info) { return info->createdSignatures; }
uint32_t worm_info_remainingSignatures(WormInfo *info) { return info->remainingSignatures; }
uint32_t worm_info_hardwareVersion(WormInfo *info) { return 0x00010000u; }
uint32_t worm_info_softwareVersion(WormInfo *info) { return info->softwareVersion; }
const char *worm_info_tseDescription(WormInfo *info) { return "WormAPI stand-in module"; }
uint32_t worm_info_maxTimeSynchronizationDelay(WormInfo *info) { return 300; }
uint32_t worm_info_timeUntilNextSelfTest(WormInfo *info) { return info->timeUntilNextSelfTest; }
uint64_t worm_info_tarExportSize(WormInfo *info) { return info->tarExportSize; }

void worm_info_tsePublicKey(WormInfo *info, const unsigned char **publicKey, uint64_t *length)
{
    *publicKey = info->publicKey;
    *length = PUBLIC_KEY_SIZE;
}

void worm_info_tseSerialNumber(WormInfo *info, const unsigned char **serial, uint64_t *length)
{
    *serial = info->serialNumber;
    *length = SERIAL_SIZE;
}

/* The certificate is text naming the serial number, public key and expiry. */
int worm_getLogMessageCertificate(WormContext *context, unsigned char *certificate, int *certificateLength)
{
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    unsigned char serial[SERIAL_SIZE], key[PUBLIC_KEY_SIZE];
    char serialHex[2 * SERIAL_SIZE + 1], keyHex[2 * PUBLIC_KEY_SIZE + 1], text[512];
    serialNumber(serial);
    publicKey(key);
    hex(serialHex, serial, SERIAL_SIZE);
    hex(keyHex, key, PUBLIC_KEY_SIZE);
    int length = snprintf(text, sizeof text, "serialNumber=%s\npublicKey=%s\nexpires=%llu\n", serialHex, keyHex,
                          (unsigned long long)device.setupAt + CERTIFICATE_VALIDITY);
    if (certificate != NULL) {
        if (*certificateLength < length)
            return WORM_ERROR_BUFFER_TOO_SMALL;
        memcpy(certificate, text, length);
    }
    *certificateLength = length;
    return WORM_OK;
}

int worm_tse_factoryReset(WormContext *context)
{
    deleteEntries();
    free(device.transactions);
    memset(&device, 0, sizeof device);
    context->admin = context->timeAdmin = 0;
    return WORM_OK;
}

int worm_tse_decommission(WormContext *context)
{
    int status = adminAllowed(context);
    if (status != WORM_OK)
        return status;
    if (device.decommissioned)
        return WORM_ERROR_DECOMMISSIONED;
    device.decommissioned = 1;
    return WORM_OK;
}

int worm_tse_firmwareUpdate(WormContext *context, const unsigned char *firmwareData)
{
    if (firmwareData == NULL)
        return WORM_ERROR_PARAMETER;
    firmwareUpdates++;
    return WORM_OK;
}

int worm_user_change_puk(WormContext *context, const unsigned char *puk, int pukLength, const unsigned char *newPuk,
                         int newPukLength, int *remainingRetries)
{
    *remainingRetries = device.pukRetries;
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (newPuk == NULL || newPukLength != PUK_LENGTH)
        return WORM_ERROR_PARAMETER;
    int status = verify(device.puk, &device.pukRetries, puk, pukLength, remainingRetries);
    if (status == WORM_OK)
        memcpy(device.puk, newPuk, PUK_LENGTH);
    return status;
}

/* What a new PIN needs: a set-up module, a known user and the length that setup asks for. */
static int newPinAllowed(int id, const unsigned char *newPin, int newPinLength, char **stored, int **retries)
{
    if (!device.initialized)
        return WORM_ERROR_NOT_INITIALIZED;
    if (userPin(id, stored, retries) != WORM_OK || newPin == NULL || newPinLength != PIN_LENGTH)
        return WORM_ERROR_PARAMETER;
    return WORM_OK;
}

int worm_user_change_pin(WormContext *context, int id, const unsigned char *pin, int pinLength, const unsigned char *newPin,
                         int newPinLength, int *remainingRetries)
{
    char *stored;
    int *retries;
    *remainingRetries = 0;
    int status = newPinAllowed(id, newPin, newPinLength, &stored, &retries);
    if (status != WORM_OK)
        return status;
    status = verify(stored, retries, pin, pinLength, remainingRetries);
    if (status == WORM_OK)
        memcpy(stored, newPin, PIN_LENGTH);
    return status;
}

int worm_user_unblock(WormContext *context, int id, const unsigned char *puk, int pukLength, const unsigned char *newPin,
                      int newPinLength, int *remainingRetries)
{
    char *stored;
    int *retries;
    *remainingRetries = device.pukRetries;
    int status = newPinAllowed(id, newPin, newPinLength, &stored, &retries);
    if (status != WORM_OK)
        return status;
    status = verify(device.puk, &device.pukRetries, puk, pukLength, remainingRetries);
    if (status == WORM_OK) {
        memcpy(stored, newPin, PIN_LENGTH);
        *retries = RETRIES;
    }
    return status;
}

int worm_tse_registerClient(WormContext *context, const char *id)
{
    int status = adminAllowed(context);
    if (status != WORM_OK)
        return status;
    if (!validClientId(id))
        return WORM_ERROR_PARAMETER;
    if (findClient(id) >= 0)
        return WORM_ERROR_CLIENT_REGISTERED;
    if (device.clientCount == MAX_CLIENTS)
        return WORM_ERROR_TOO_MANY_CLIENTS;
    addClient(id);
    return WORM_OK;
}

int worm_tse_deregisterClient(WormContext *context, const char *id)
{
    int status = adminAllowed(context);
    if (status != WORM_OK)
        return status;
    int index = findClient(id);
    if (index < 0)
        return WORM_ERROR_CLIENT_NOT_REGISTERED;
    memmove(device.clients[index], device.clients[index + 1], (size_t)(device.clientCount - index - 1) * CLIENT_ID_SIZE);
    device.clientCount--;
    return WORM_OK;
}

int worm_tse_listRegisteredClients(WormContext *context, int toSkip, WormRegisteredClients *clients)
{
    memset(clients, 0, sizeof *clients);
    int status = adminAllowed(context);
    if (status != WORM_OK)
        return status;
    if (toSkip < 0)
        return WORM_ERROR_PARAMETER;
    for (int i = toSkip; i < device.clientCount; i++)
        memcpy(clients->clientIds + CLIENT_ID_SIZE * clients->amount++, device.clients[i], CLIENT_ID_SIZE);
    return WORM_OK;
}

int worm_transaction_listStartedTransactions(WormContext *context, const char *clientId, int toSkip, uint64_t *transactionNumbers,
                                             int transactionNumbersLength, int *storedTransactionNumbers)
{
    *storedTransactionNumbers = 0;
    if (toSkip < 0 || transactionNumbersLength < 0)
        return WORM_ERROR_PARAMETER;
    memset(transactionNumbers, 0, (size_t)transactionNumbersLength * sizeof(uint64_t));
    int skipped = 0;
    for (size_t i = 0; i < device.transactionCount && *storedTransactionNumbers < transactionNumbersLength; i++) {
        Transaction *t = &device.transactions[i];
        if (t->finished || (clientId != NULL && strcmp(t->client, clientId) != 0))
            continue;
        if (skipped < toSkip)
            skipped++;
        else
            transactionNumbers[(*storedTransactionNumbers)++] = t->number;
    }
    return WORM_OK;
}

/* Entries are numbered from 1 in the order they were signed; 0 means there is none. */
int worm_entry_iterate_first(WormContext *context, uint64_t *id)
{
    *id = device.entryCount > 0 ? 1 : 0;
    return WORM_OK;
}

int worm_entry_iterate_next(WormContext *context, uint64_t id, uint64_t *nextId)
{
    *nextId = id < device.entryCount ? id + 1 : 0;
    return WORM_OK;
}

/* Hands the stored entries' bytes to the callback; a non-zero answer stops the export. */
int worm_export_tar(WormContext *context, WormExportTarCallback callback, void *callbackData)
{
    if (callback == NULL)
        return WORM_ERROR_PARAMETER;
    for (size_t i = 0; i < device.entryCount; i++) {
        for (size_t offset = 0; offset < device.entries[i].length; offset += EXPORT_CHUNK) {
            size_t left = device.entries[i].length - offset;
            if (callback(device.entries[i].data + offset, (unsigned int)(left < EXPORT_CHUNK ? left : EXPORT_CHUNK), callbackData) != 0)
                return WORM_ERROR_EXPORT_ABORTED;
        }
    }
    return WORM_OK;
}

int worm_export_deleteStoredData(WormContext *context)
{
    int status = adminAllowed(context);
    if (status != WORM_OK)
        return status;
    deleteEntries();
    return WORM_OK;
}
