/* Stand-in for the device's recorder library (rcdrce.dll), for running the
 * program on Linux under Mono: the Sonnet client.
 *
 * Each transaction starts a detached thread that speaks plain HTTP/1.0
 * ("Connection: close") to the given server and port, then returns at once.
 * isTransactionDone, getPercentDone and getErrorMessage follow the last
 * transaction started.  Every servlet lives under /spsedictation/ and the
 * server answers 200 for application results; a body holding "<!error>"
 * carries an error message (up to the next '<'), any other body is success. */

#define _GNU_SOURCE
#include <fcntl.h>
#include <netdb.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <unistd.h>
#include "rcdrce.h"

#define CHUNK 4096
#define TIMEOUT_S 30
#define MAX_ANSWER (64 << 20)

enum { LOGIN, DICTATION, SETTINGS, PNX_USER };

typedef struct {
    unsigned id;
    int kind;
    char *server, port[24], *a[9];
} job;

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static unsigned last_id;                 /* the transaction the getters follow */
static int done = 1, percent;
static uint16_t errmsg[1024];            /* UTF-16, "" on success */

/* ---- growing strings ---- */

typedef struct { char *s; size_t n, cap; } buf;

static void add(buf *b, const char *s, size_t n)
{
    if (b->n + n + 1 > b->cap) b->s = realloc(b->s, b->cap = (b->n + n + 1) * 2);
    memcpy(b->s + b->n, s, n);
    b->s[b->n += n] = 0;
}

static void addf(buf *b, const char *fmt, ...)
{
    char tmp[512];
    va_list ap;
    va_start(ap, fmt);
    int n = vsnprintf(tmp, sizeof tmp, fmt, ap);
    va_end(ap);
    add(b, tmp, n < (int)sizeof tmp ? (size_t)n : sizeof tmp - 1);
}

/* "?key=value" for the first parameter, "&key=value" after it. */
static void param(buf *b, const char *key, const char *val)
{
    addf(b, "%c%s=", strchr(b->s, '?') ? '&' : '?', key);
    for (const unsigned char *p = (const unsigned char *)val; *p; p++) {
        if ((*p >= 'A' && *p <= 'Z') || (*p >= 'a' && *p <= 'z') || (*p >= '0' && *p <= '9')
            || strchr("-_.~", *p)) add(b, (const char *)p, 1);
        else addf(b, "%%%02X", *p);
    }
}

static char *msg(const char *fmt, ...)
{
    char *s;
    va_list ap;
    va_start(ap, fmt);
    if (vasprintf(&s, fmt, ap) < 0) s = NULL;
    va_end(ap);
    return s;
}

/* ---- shared state ---- */

static void set_percent(job *j, int p)
{
    pthread_mutex_lock(&mu);
    if (j->id == last_id) percent = p;
    pthread_mutex_unlock(&mu);
}

/* Ends the transaction; err (freed here) is NULL on success. */
static void finish(job *j, char *err)
{
    pthread_mutex_lock(&mu);
    if (j->id == last_id) {
        size_t n;
        uint16_t *u = rc_utf16(err ? err : "", (size_t)-1, &n);
        if (n >= sizeof errmsg / 2) n = sizeof errmsg / 2 - 1;
        memcpy(errmsg, u, n * 2);
        errmsg[n] = 0;
        free(u);
        if (!err) percent = 100;
        done = 1;
    }
    pthread_mutex_unlock(&mu);
    free(err);
}

/* ---- HTTP ---- */

static int send_all(int s, const char *p, size_t n)
{
    while (n > 0) {
        ssize_t k = send(s, p, n, MSG_NOSIGNAL);
        if (k <= 0) return -1;
        p += k;
        n -= k;
    }
    return 0;
}

/* One request.  Returns the body of a 200 answer (NUL-terminated, length in
 * *blen) or NULL with *err set.  fd >= 0: its size bytes go out as the body. */
static char *http(job *j, const char *method, const char *target, int fd, off_t size,
                  size_t *blen, char **err)
{
    struct addrinfo hints = { .ai_family = AF_UNSPEC, .ai_socktype = SOCK_STREAM }, *ai, *p;
    struct timeval tv = { TIMEOUT_S, 0 };
    int s = -1, status = 0;
    buf req = { 0 }, ans = { 0 };
    char *body = NULL, *hend;

    if (getaddrinfo(j->server, j->port, &hints, &ai) != 0) {
        *err = msg("Could not find the server %s.", j->server);
        return NULL;
    }
    for (p = ai; p; p = p->ai_next) {
        if ((s = socket(p->ai_family, p->ai_socktype, p->ai_protocol)) < 0) continue;
        setsockopt(s, SOL_SOCKET, SO_SNDTIMEO, &tv, sizeof tv);
        setsockopt(s, SOL_SOCKET, SO_RCVTIMEO, &tv, sizeof tv);
        if (connect(s, p->ai_addr, p->ai_addrlen) == 0) break;
        close(s);
        s = -1;
    }
    freeaddrinfo(ai);
    if (s < 0) {
        *err = msg("Could not connect to the server %s:%s.", j->server, j->port);
        return NULL;
    }

    addf(&req, strchr(j->server, ':') ? "%s %s HTTP/1.0\r\nHost: [%s]:%s\r\n"
                                      : "%s %s HTTP/1.0\r\nHost: %s:%s\r\n",
         method, target, j->server, j->port);
    addf(&req, "User-Agent: rcdrce-stand-in\r\nConnection: close\r\n");
    if (fd >= 0)
        addf(&req, "Content-Type: application/octet-stream\r\nContent-Length: %lld\r\n",
             (long long)size);
    add(&req, "\r\n", 2);
    int sent_ok = send_all(s, req.s, req.n) == 0;
    free(req.s);
    if (fd >= 0 && sent_ok) {
        char chunk[CHUNK];
        off_t sent = 0;
        ssize_t k;
        while (sent < size && (k = read(fd, chunk, sizeof chunk)) > 0) {
            if (k > size - sent) k = size - sent;
            if (send_all(s, chunk, k) != 0) { sent_ok = 0; break; }
            sent += k;
            set_percent(j, (int)(sent * 100 / size));
        }
        if (sent_ok && sent < size) {      /* the file shrank under us */
            close(s);
            *err = msg("Could not read the whole file.");
            return NULL;
        }
    }

    /* Read the answer even after a failed send: the server may have answered early. */
    for (;;) {
        char tmp[CHUNK];
        ssize_t k = recv(s, tmp, sizeof tmp, 0);
        if (k <= 0 || ans.n + k > MAX_ANSWER) break;
        add(&ans, tmp, k);
    }
    close(s);
    if (!ans.s || sscanf(ans.s, "HTTP/%*d.%*d %d", &status) != 1) {
        *err = !sent_ok ? msg("Lost the connection to the server %s:%s.", j->server, j->port)
                        : msg("The server %s:%s did not answer.", j->server, j->port);
    } else if (status != 200) {
        *err = msg("Server returned HTTP status %d.", status);
    } else {
        size_t off = (hend = strstr(ans.s, "\r\n\r\n")) ? (size_t)(hend - ans.s) + 4
                   : (hend = strstr(ans.s, "\n\n")) ? (size_t)(hend - ans.s) + 2 : ans.n;
        *blen = ans.n - off;
        body = malloc(*blen + 1);
        memcpy(body, ans.s + off, *blen);
        body[*blen] = 0;
    }
    free(ans.s);
    return body;
}

/* The application error a 200 body carries, or NULL. */
static char *app_error(const char *body, size_t n)
{
    const char *e = memmem(body, n, "<!error>", 8), *end;
    if (!e) return NULL;
    e += 8;
    end = memchr(e, '<', body + n - e);
    if (!end) end = body + n;
    if (end == e) return msg("The server reported an error.");   /* "" would mean success */
    return strndup(e, end - e);
}

/* A GET whose answer is only success or an error message. */
static char *simple(job *j, buf *url)
{
    size_t n;
    char *err = NULL, *body = http(j, "GET", url->s, -1, 0, &n, &err);
    if (body) err = app_error(body, n);
    free(body);
    return err;
}

static char *create_dictation(job *j, buf *url)
{
    char *path = rc_path(j->a[2]), *name = strrchr(path, '/'), *err = NULL, *body;
    struct stat st;
    size_t n;
    int fd = open(path, O_RDONLY);
    name = name ? name + 1 : path;
    if (fd < 0 || fstat(fd, &st) != 0) {
        err = msg("Could not open the file %s.", name);
    } else {
        param(url, "userid", j->a[0]);
        param(url, "pwd", j->a[1]);
        param(url, "filename", name);
        param(url, "workType", j->a[3]);
        param(url, "descr", j->a[4]);
        param(url, "priority", j->a[5]);
        param(url, "length", j->a[6]);
        param(url, "fileSize", j->a[7]);
        param(url, "patientID", j->a[8]);
        if ((body = http(j, "POST", url->s, fd, st.st_size, &n, &err))) err = app_error(body, n);
        free(body);
    }
    if (fd >= 0) close(fd);
    free(path);
    return err;
}

/* worktype.ini and priority.ini into appPath; a file the server refuses is skipped. */
static char *settings(job *j, buf *url)
{
    static const char *files[] = { "worktype.ini", "priority.ini" };
    char *dir = rc_path(j->a[2]), *err = NULL;
    size_t base = url->n;
    for (int i = 0; i < 2 && !err; i++) {
        size_t n;
        char *body, *path;
        url->s[url->n = base] = 0;
        param(url, "userid", j->a[0]);
        param(url, "pwd", j->a[1]);
        param(url, "file", files[i]);
        if (!(body = http(j, "GET", url->s, -1, 0, &n, &err))) break;
        char *refused = app_error(body, n);
        if (!refused) {
            path = msg("%s%s%s", dir, *dir && dir[strlen(dir) - 1] != '/' ? "/" : "", files[i]);
            FILE *f = fopen(path, "wb");
            if (!f || fwrite(body, 1, n, f) != n) err = msg("Could not write %s.", path);
            if (f && fclose(f) != 0 && !err) err = msg("Could not write %s.", path);
            free(path);
        }
        free(refused);
        free(body);
        set_percent(j, 50 * (i + 1));
    }
    free(dir);
    return err;
}

static void *run(void *arg)
{
    job *j = arg;
    buf url = { 0 };
    char *err = NULL;
    static const char *servlet[] = { "LoginServlet", "CreateDictationServlet",
                                     "GetSystemSettingsServlet", "CreatePortnexusUserServlet" };
    addf(&url, "/spsedictation/%s", servlet[j->kind]);
    switch (j->kind) {
    case LOGIN:
        param(&url, "userid", j->a[0]);
        param(&url, "pwd", j->a[1]);
        err = simple(j, &url);
        break;
    case DICTATION: err = create_dictation(j, &url); break;
    case SETTINGS: err = settings(j, &url); break;
    case PNX_USER:
        param(&url, "useridNew", j->a[0]);
        param(&url, "ln", j->a[1]);
        err = simple(j, &url);
        break;
    }
    finish(j, err);
    free(url.s);
    free(j->server);
    for (int i = 0; i < 9; i++) free(j->a[i]);
    free(j);
    return NULL;
}

/* Copies the arguments, makes this the transaction the getters follow, starts it. */
static intptr_t start(int kind, const char *server, intptr_t port, int nargs, ...)
{
    job *j = calloc(1, sizeof *j);
    va_list ap;
    pthread_t th;
    pthread_attr_t at;

    j->kind = kind;
    j->server = strdup(server ? server : "");
    snprintf(j->port, sizeof j->port, "%ld", (long)port);
    va_start(ap, nargs);
    for (int i = 0; i < 9; i++) {
        const char *s = i < nargs ? va_arg(ap, const char *) : NULL;
        j->a[i] = strdup(s ? s : "");
    }
    va_end(ap);

    pthread_mutex_lock(&mu);
    j->id = ++last_id;
    done = 0;
    percent = 0;
    errmsg[0] = 0;
    pthread_mutex_unlock(&mu);

    pthread_attr_init(&at);
    pthread_attr_setdetachstate(&at, PTHREAD_CREATE_DETACHED);
    if (pthread_create(&th, &at, run, j) != 0) {
        finish(j, msg("Could not start the transaction."));
        free(j->server);
        for (int i = 0; i < 9; i++) free(j->a[i]);
        free(j);
    }
    pthread_attr_destroy(&at);
    return 0;
}

/* ---- entry points ---- */

intptr_t LoginTransaction(const char *server, intptr_t port, const char *userid, const char *pwd)
{
    return start(LOGIN, server, port, 2, userid, pwd);
}

intptr_t CreateDictationTransaction(const char *server, intptr_t port, const char *userid,
                                    const char *pwd, const char *filename, const char *workType,
                                    const char *descr, const char *priority, const char *length,
                                    const char *fileSize, const char *patientId)
{
    return start(DICTATION, server, port, 9, userid, pwd, filename, workType, descr, priority,
                 length, fileSize, patientId);
}

intptr_t GetSystemSettingsTransaction(const char *server, intptr_t port, const char *userid,
                                      const char *pwd, const char *appPath)
{
    return start(SETTINGS, server, port, 3, userid, pwd, appPath);
}

intptr_t CreatePortnexusUserTransaction(const char *server, intptr_t port, const char *userid,
                                        const char *name)
{
    return start(PNX_USER, server, port, 2, userid, name);
}

int isTransactionDone(void)
{
    pthread_mutex_lock(&mu);
    int d = done;
    pthread_mutex_unlock(&mu);
    return d;
}

intptr_t getPercentDone(void)
{
    pthread_mutex_lock(&mu);
    int p = percent;
    pthread_mutex_unlock(&mu);
    return p;
}

intptr_t getErrorMessage(void) { return (intptr_t)errmsg; }
