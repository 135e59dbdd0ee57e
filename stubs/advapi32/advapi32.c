/*
 * Stand-in for the Windows credential store (advapi32.dll CredWrite, CredRead, CredFree,
 * CredDelete), which is not on these machines. Mono resolves a DllImport of advapi32.dll to
 * libadvapi32.so in the program's folder. Entries (type, target name, user name, password blob)
 * are kept in ~/.credential-store-standin, one line each, so that they last between runs as
 * CRED_PERSIST_ENTERPRISE entries do. Strings are UTF-16, as in CREDENTIALW.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef uint16_t WCHAR;

typedef struct {
    uint32_t Flags;
    uint32_t Type;
    WCHAR *TargetName;
    WCHAR *Comment;
    uint32_t LastWritten[2];
    uint32_t CredentialBlobSize;
    uint8_t *CredentialBlob;
    uint32_t Persist;
    uint32_t AttributeCount;
    void *Attributes;
    WCHAR *TargetAlias;
    WCHAR *UserName;
} CREDENTIALW;

/* One stored entry: the type and three hex-encoded byte strings. */
typedef struct {
    unsigned type;
    char target[1024];
    char user[1024];
    char blob[2048];
} Entry;

static size_t wide_bytes(const WCHAR *text) {
    size_t n = 0;
    while (text && text[n]) n++;
    return n * sizeof(WCHAR);
}

static void to_hex(const uint8_t *bytes, size_t length, char *out) {
    for (size_t i = 0; i < length; i++) sprintf(out + i * 2, "%02x", bytes[i]);
    out[length * 2] = '\0';
}

static uint8_t *from_hex(const char *hex, size_t *length, size_t terminator) {
    *length = strlen(hex) / 2;
    uint8_t *bytes = calloc(*length + terminator, 1);
    for (size_t i = 0; i < *length; i++) sscanf(hex + i * 2, "%2hhx", &bytes[i]);
    return bytes;
}

static void store_path(char *path, size_t size) {
    const char *home = getenv("HOME");
    snprintf(path, size, "%s/.credential-store-standin", home ? home : ".");
}

/* Reads every entry; returns how many there are. */
static int load(Entry **entries) {
    char path[4096];
    store_path(path, sizeof path);
    *entries = NULL;
    FILE *file = fopen(path, "r");
    if (!file) return 0;
    int count = 0;
    Entry entry;
    while (fscanf(file, "%u %1023s %1023s %2047s", &entry.type, entry.target, entry.user, entry.blob) == 4) {
        *entries = realloc(*entries, sizeof(Entry) * (count + 1));
        (*entries)[count++] = entry;
    }
    fclose(file);
    return count;
}

static int save(const Entry *entries, int count) {
    char path[4096];
    store_path(path, sizeof path);
    FILE *file = fopen(path, "w");
    if (!file) return 0;
    for (int i = 0; i < count; i++)
        fprintf(file, "%u %s %s %s\n", entries[i].type, entries[i].target, entries[i].user, entries[i].blob);
    fclose(file);
    return 1;
}

static int find(const Entry *entries, int count, const WCHAR *target, unsigned type) {
    char hex[1024];
    to_hex((const uint8_t *)target, wide_bytes(target), hex);
    for (int i = 0; i < count; i++)
        if (entries[i].type == type && strcmp(entries[i].target, hex) == 0) return i;
    return -1;
}

/* Removes the entry with this target and type; returns whether there was one. */
static int remove_entry(const WCHAR *target, unsigned type) {
    Entry *entries;
    int count = load(&entries);
    int index = find(entries, count, target, type);
    if (index >= 0) {
        entries[index] = entries[count - 1];
        save(entries, count - 1);
    }
    free(entries);
    return index >= 0;
}

int CredWrite(const CREDENTIALW *credential, uint32_t flags) {
    (void)flags;
    if (!credential || !credential->TargetName || wide_bytes(credential->TargetName) * 2 >= 1024 ||
        wide_bytes(credential->UserName) * 2 >= 1024 || credential->CredentialBlobSize * 2 >= 2048)
        return 0;
    remove_entry(credential->TargetName, credential->Type);
    Entry *entries;
    int count = load(&entries);
    entries = realloc(entries, sizeof(Entry) * (count + 1));
    Entry *entry = &entries[count];
    entry->type = credential->Type;
    to_hex((const uint8_t *)credential->TargetName, wide_bytes(credential->TargetName), entry->target);
    to_hex((const uint8_t *)credential->UserName, wide_bytes(credential->UserName), entry->user);
    to_hex(credential->CredentialBlob, credential->CredentialBlobSize, entry->blob);
    /* An empty field is stored as "-" so that each line keeps four fields. */
    if (!entry->user[0]) strcpy(entry->user, "-");
    if (!entry->blob[0]) strcpy(entry->blob, "-");
    int saved = save(entries, count + 1);
    free(entries);
    return saved;
}

int CredRead(const WCHAR *target, uint32_t type, uint32_t flags, CREDENTIALW **credential) {
    (void)flags;
    Entry *entries;
    int count = load(&entries);
    int index = find(entries, count, target, type);
    if (index >= 0 && credential) {
        size_t length;
        CREDENTIALW *result = calloc(1, sizeof(CREDENTIALW));
        result->Type = entries[index].type;
        result->TargetName = (WCHAR *)from_hex(entries[index].target, &length, sizeof(WCHAR));
        result->UserName = (WCHAR *)from_hex(strcmp(entries[index].user, "-") ? entries[index].user : "", &length, sizeof(WCHAR));
        result->CredentialBlob = from_hex(strcmp(entries[index].blob, "-") ? entries[index].blob : "", &length, 0);
        result->CredentialBlobSize = (uint32_t)length;
        result->Persist = 3;
        *credential = result;
    }
    free(entries);
    return index >= 0;
}

int CredDelete(const WCHAR *target, uint32_t type, uint32_t flags) {
    (void)flags;
    return remove_entry(target, type);
}

/* Releases a credential that CredRead returned. */
void CredFree(void *buffer) {
    CREDENTIALW *credential = buffer;
    if (!credential) return;
    free(credential->TargetName);
    free(credential->UserName);
    free(credential->CredentialBlob);
    free(credential);
}
