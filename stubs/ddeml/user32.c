/*
 * Stand-in for the DDEML functions of user32.dll that DDE_Control calls. It plays the
 * provider's DDE server: items and values come from the feed file named by FEED_FILE, one
 * "name=value" line each. Advise links are checked against the feed on a thread of its own,
 * which sends changed values to the instance's callback as XTYP_ADVDATA (with no data for a warm
 * link, one started with XTYPF_NODATA). The thread runs while a DDEML instance exists, so that
 * the program can end after the last DdeUninitialize.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <sys/stat.h>
#include <time.h>

typedef intptr_t (*DdeCallback)(int uType, int uFmt, intptr_t hConv, intptr_t hsz1, intptr_t hsz2,
                                intptr_t hData, intptr_t dwData1, intptr_t dwData2);

#define CF_TEXT 1
#define XTYP_ADVDATA 0x4010
#define XTYP_ADVSTART 0x1030
#define XTYP_ADVSTOP 0x8040
#define XTYP_REQUEST 0x20B0
#define XTYPF_NODATA 0x0004
#define EC_ENABLEALL 0
#define EC_DISABLE 0x8
#define DMLERR_INVALIDPARAMETER 0x4006
#define DMLERR_NOTPROCESSED 0x4009
#define DMLERR_NO_CONV_ESTABLISHED 0x400A
#define MAX_SLOTS 256

typedef struct { char *text; int refs; } StringSlot;
typedef struct { unsigned char *bytes; int size; int used; } DataSlot;
typedef struct { int used; DdeCallback callback; int lastError; } Instance;
typedef struct { int used; int inst; intptr_t topic; int enabled; } Conversation;
/* An advise link, or an update waiting to be sent: the item and its value on a conversation. */
typedef struct Link { int conv; char *item; char *value; int warm; struct Link *next; } Link;
typedef Link Pending;
typedef struct { char *name; char *value; } FeedEntry;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t wake = PTHREAD_COND_INITIALIZER;
static pthread_t watcher;
static int watcherStarted;
static StringSlot *strings;
static int stringCount;
static DataSlot *datas;
static int dataCount;
static Instance instances[MAX_SLOTS];
static Conversation convs[MAX_SLOTS];
static Link *links;
static Pending *pending;
static FeedEntry *feed;
static int feedCount;
static struct stat feedStat;
static int feedLoaded;

/* Reads the feed file again when it changed; returns 0 when it does not exist. */
static int load_feed(void)
{
    const char *path = getenv("FEED_FILE");
    struct stat st;
    if (!path || stat(path, &st) != 0) {
        return 0;
    }
    if (feedLoaded && st.st_mtim.tv_sec == feedStat.st_mtim.tv_sec && st.st_mtim.tv_nsec == feedStat.st_mtim.tv_nsec
        && st.st_size == feedStat.st_size && st.st_ino == feedStat.st_ino) {
        return 1;
    }
    FILE *f = fopen(path, "r");
    if (!f) {
        return 0;
    }
    for (int i = 0; i < feedCount; i++) {
        free(feed[i].name);
    }
    free(feed);
    feed = NULL;
    feedCount = 0;
    char *line = NULL;
    size_t cap = 0;
    while (getline(&line, &cap, f) >= 0) {
        line[strcspn(line, "\r\n")] = 0;
        char *eq = strchr(line, '=');
        if (!eq) {
            continue;
        }
        *eq = 0;
        feed = realloc(feed, sizeof(FeedEntry) * (feedCount + 1));
        feed[feedCount].name = strdup(line);
        feed[feedCount].value = feed[feedCount].name + (eq - line) + 1;
        strcpy(feed[feedCount].value, eq + 1);
        feedCount++;
    }
    free(line);
    fclose(f);
    feedStat = st;
    feedLoaded = 1;
    return 1;
}

static const char *feed_value(const char *name)
{
    if (!load_feed()) {
        return NULL;
    }
    for (int i = 0; i < feedCount; i++) {
        if (strcmp(feed[i].name, name) == 0) {
            return feed[i].value;
        }
    }
    return NULL;
}

static intptr_t add_string(const char *text)
{
    for (int i = 0; i < stringCount; i++) {
        if (strings[i].text && strcmp(strings[i].text, text) == 0) {
            strings[i].refs++;
            return i + 1;
        }
    }
    strings = realloc(strings, sizeof(StringSlot) * (stringCount + 1));
    strings[stringCount].text = strdup(text);
    strings[stringCount].refs = 1;
    return ++stringCount;
}

static const char *string_of(intptr_t hsz)
{
    return (hsz > 0 && hsz <= stringCount) ? strings[hsz - 1].text : NULL;
}

static void release_string(intptr_t hsz)
{
    if (string_of(hsz) && strings[hsz - 1].refs > 0) {
        strings[hsz - 1].refs--;
    }
}

static intptr_t add_data(const char *text)
{
    int slot = 0;
    while (slot < dataCount && datas[slot].used) {
        slot++;
    }
    if (slot == dataCount) {
        datas = realloc(datas, sizeof(DataSlot) * ++dataCount);
    }
    datas[slot].size = (int)strlen(text);
    datas[slot].bytes = (unsigned char *)strdup(text);
    datas[slot].used = 1;
    return slot + 1;
}

static DataSlot *data_of(intptr_t h)
{
    return (h > 0 && h <= dataCount && datas[h - 1].used) ? &datas[h - 1] : NULL;
}

static Conversation *conv_of(intptr_t h)
{
    return (h > 0 && h <= MAX_SLOTS && convs[h - 1].used) ? &convs[h - 1] : NULL;
}

static Instance *inst_of(int id)
{
    return (id > 0 && id <= MAX_SLOTS && instances[id - 1].used) ? &instances[id - 1] : NULL;
}

static Link **find_link(int conv, const char *item)
{
    Link **p = &links;
    while (*p && !((*p)->conv == conv && strcmp((*p)->item, item) == 0)) {
        p = &(*p)->next;
    }
    return p;
}

static void drop_entries(Link **list, int conv)
{
    for (Link **p = list; *p;) {
        if ((*p)->conv == conv) {
            Link *gone = *p;
            *p = gone->next;
            free(gone->item);
            free(gone->value);
            free(gone);
        } else {
            p = &(*p)->next;
        }
    }
}

static void drop_conversation(int conv)
{
    drop_entries(&links, conv);
    drop_entries(&pending, conv);
    release_string(convs[conv - 1].topic);
    memset(&convs[conv - 1], 0, sizeof(Conversation));
}

/* Queues each advised item whose feed value changed since it was last sent. */
static void queue_changes(void)
{
    for (Link *l = links; l; l = l->next) {
        const char *now = feed_value(l->item);
        if (now && strcmp(now, l->value) != 0) {
            free(l->value);
            l->value = strdup(now);
            Pending *p = calloc(1, sizeof(Pending));
            p->conv = l->conv;
            p->warm = l->warm;
            p->item = strdup(l->item);
            p->value = strdup(now);
            Pending **tail = &pending;
            while (*tail) {
                tail = &(*tail)->next;
            }
            *tail = p;
        }
    }
}

/* Takes the first queued update whose conversation has its callbacks enabled. */
static Pending *take_deliverable(void)
{
    for (Pending **p = &pending; *p; p = &(*p)->next) {
        if (convs[(*p)->conv - 1].enabled) {
            Pending *found = *p;
            *p = found->next;
            return found;
        }
    }
    return NULL;
}

static int any_instance(void)
{
    for (int i = 0; i < MAX_SLOTS; i++) {
        if (instances[i].used) {
            return 1;
        }
    }
    return 0;
}

static void *watch_feed(void *unused)
{
    (void)unused;
    pthread_mutex_lock(&lock);
    while (any_instance()) {
        struct timespec until;
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_nsec += 200 * 1000000L;
        if (until.tv_nsec >= 1000000000L) {
            until.tv_sec++;
            until.tv_nsec -= 1000000000L;
        }
        pthread_cond_timedwait(&wake, &lock, &until);
        queue_changes();
        Pending *p;
        while ((p = take_deliverable()) != NULL) {
            Conversation *c = &convs[p->conv - 1];
            DdeCallback callback = instances[c->inst - 1].callback;
            intptr_t topic = c->topic;
            intptr_t item = add_string(p->item);
            intptr_t data = p->warm ? 0 : add_data(p->value);
            pthread_mutex_unlock(&lock);
            callback(XTYP_ADVDATA, CF_TEXT, p->conv, topic, item, data, 0, 0);
            pthread_mutex_lock(&lock);
            release_string(item);
            if (data) {
                free(data_of(data)->bytes);
                data_of(data)->used = 0;
            }
            free(p->item);
            free(p->value);
            free(p);
        }
    }
    watcherStarted = 0;
    pthread_mutex_unlock(&lock);
    return NULL;
}

int DdeInitialize(int *pidInst, DdeCallback callback, int afCmd, int ulRes)
{
    (void)afCmd;
    (void)ulRes;
    pthread_mutex_lock(&lock);
    int slot = 0;
    while (slot < MAX_SLOTS && instances[slot].used) {
        slot++;
    }
    if (slot == MAX_SLOTS) {
        pthread_mutex_unlock(&lock);
        return DMLERR_INVALIDPARAMETER;
    }
    instances[slot].used = 1;
    instances[slot].callback = callback;
    instances[slot].lastError = 0;
    *pidInst = slot + 1;
    if (!watcherStarted) {
        pthread_create(&watcher, NULL, watch_feed, NULL);
        pthread_detach(watcher);
        watcherStarted = 1;
    }
    pthread_mutex_unlock(&lock);
    return 0;
}

int DdeUninitialize(int idInst)
{
    pthread_mutex_lock(&lock);
    Instance *inst = inst_of(idInst);
    if (inst) {
        for (int i = 0; i < MAX_SLOTS; i++) {
            if (convs[i].used && convs[i].inst == idInst) {
                drop_conversation(i + 1);
            }
        }
        memset(inst, 0, sizeof(Instance));
    }
    pthread_cond_signal(&wake);
    pthread_mutex_unlock(&lock);
    return inst != NULL;
}

intptr_t DdeConnect(int idInst, intptr_t hszService, intptr_t hszTopic, void *pCC)
{
    (void)pCC;
    pthread_mutex_lock(&lock);
    intptr_t conv = 0;
    Instance *inst = inst_of(idInst);
    if (inst && string_of(hszService) && string_of(hszTopic) && load_feed()) {
        for (int i = 0; i < MAX_SLOTS && !conv; i++) {
            if (!convs[i].used) {
                convs[i].used = 1;
                convs[i].inst = idInst;
                convs[i].topic = add_string(string_of(hszTopic));
                convs[i].enabled = 1;
                conv = i + 1;
            }
        }
    }
    if (inst && !conv) {
        inst->lastError = DMLERR_NO_CONV_ESTABLISHED;
    }
    pthread_mutex_unlock(&lock);
    return conv;
}

int DdeDisconnect(intptr_t hConv)
{
    pthread_mutex_lock(&lock);
    int ok = conv_of(hConv) != NULL;
    if (ok) {
        drop_conversation((int)hConv);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

intptr_t DdeCreateStringHandle(int idInst, const char *psz, int iCodePage)
{
    (void)iCodePage;
    pthread_mutex_lock(&lock);
    intptr_t h = (inst_of(idInst) && psz) ? add_string(psz) : 0;
    pthread_mutex_unlock(&lock);
    return h;
}

int DdeFreeStringHandle(int idInst, intptr_t hsz)
{
    (void)idInst;
    pthread_mutex_lock(&lock);
    int ok = string_of(hsz) != NULL;
    release_string(hsz);
    pthread_mutex_unlock(&lock);
    return ok;
}

int DdeQueryString(int idInst, intptr_t hsz, char *psz, int cchMax, int iCodePage)
{
    (void)idInst;
    (void)iCodePage;
    pthread_mutex_lock(&lock);
    const char *text = string_of(hsz);
    int length = text ? (int)strlen(text) : 0;
    if (text && psz && cchMax > 0) {
        length = length < cchMax - 1 ? length : cchMax - 1;
        memcpy(psz, text, length);
        psz[length] = 0;
    }
    pthread_mutex_unlock(&lock);
    return length;
}

intptr_t DdeClientTransaction(void *pData, int cbData, intptr_t hConv, intptr_t hszItem, int wFmt, int wType,
                              int dwTimeout, int *pdwResult)
{
    (void)pData;
    (void)cbData;
    (void)dwTimeout;
    pthread_mutex_lock(&lock);
    intptr_t result = 0;
    Conversation *c = conv_of(hConv);
    const char *item = string_of(hszItem);
    if (pdwResult) {
        *pdwResult = 0;
    }
    if (c && item && wFmt == CF_TEXT) {
        const char *value = feed_value(item);
        Link **link = find_link((int)hConv, item);
        int type = wType & ~XTYPF_NODATA;
        if (type == XTYP_REQUEST && value) {
            result = add_data(value);
        } else if (type == XTYP_ADVSTART && value) {
            if (!*link) {
                *link = calloc(1, sizeof(Link));
                (*link)->conv = (int)hConv;
                (*link)->item = strdup(item);
                (*link)->value = strdup(value);
            }
            (*link)->warm = (wType & XTYPF_NODATA) != 0;
            result = 1;
        } else if (type == XTYP_ADVSTOP && *link) {
            Link *gone = *link;
            *link = gone->next;
            free(gone->item);
            free(gone->value);
            free(gone);
            result = 1;
        }
    }
    if (!result && c) {
        instances[c->inst - 1].lastError = DMLERR_NOTPROCESSED;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

int DdeGetData(intptr_t hData, unsigned char *pDst, int cbMax, int cbOff)
{
    pthread_mutex_lock(&lock);
    DataSlot *d = data_of(hData);
    int count = 0;
    if (d && cbOff >= 0 && cbOff <= d->size) {
        count = d->size - cbOff;
        if (pDst) {
            count = count < cbMax ? count : cbMax;
            memcpy(pDst, d->bytes + cbOff, count);
        }
    }
    pthread_mutex_unlock(&lock);
    return count;
}

int DdeFreeDataHandle(intptr_t hData)
{
    pthread_mutex_lock(&lock);
    DataSlot *d = data_of(hData);
    if (d) {
        free(d->bytes);
        d->used = 0;
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

int DdeEnableCallback(int idInst, intptr_t hConv, int wCmd)
{
    pthread_mutex_lock(&lock);
    int ok = inst_of(idInst) != NULL && (wCmd == EC_DISABLE || wCmd == EC_ENABLEALL);
    for (int i = 0; ok && i < MAX_SLOTS; i++) {
        if (convs[i].used && convs[i].inst == idInst && (hConv == 0 || hConv == i + 1)) {
            convs[i].enabled = wCmd == EC_ENABLEALL;
        }
    }
    pthread_cond_signal(&wake);
    pthread_mutex_unlock(&lock);
    return ok;
}

int DdeGetLastError(int idInst)
{
    pthread_mutex_lock(&lock);
    Instance *inst = inst_of(idInst);
    int error = inst ? inst->lastError : 0;
    if (inst) {
        inst->lastError = 0;
    }
    pthread_mutex_unlock(&lock);
    return error;
}
