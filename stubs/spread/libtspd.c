/*
 * Stand-in for the Spread toolkit client library (libtspd.dll, Spread 3.16): the SP_* calls that
 * acAPI declares, with their signatures and return codes. A mailbox is a TCP connection to the
 * relay daemon spreadd.py, which stands in for the Spread daemon.
 *
 * Wire format, both ways: 4-byte big-endian length, then the frame; its first byte says what it is.
 *   to the daemon:   'C' private name | 'J' group | 'L' group |
 *                    'M' service(4) mess_type(2) group '\0' message
 *   from the daemon: 'A' private group | 'M' service(4) mess_type(2) sender '\0' group '\0' message
 */
#include <errno.h>
#include <netdb.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <unistd.h>

#define ACCEPT_SESSION 1
#define ILLEGAL_SPREAD -1
#define COULD_NOT_CONNECT -2
#define CONNECTION_CLOSED -8
#define ILLEGAL_SESSION -11
#define ILLEGAL_MESSAGE -13
#define ILLEGAL_GROUP -14
#define BUFFER_TOO_SHORT -15
#define GROUPS_TOO_SHORT -16
#define MESSAGE_TOO_LONG -17

#define MAX_GROUP_NAME 32
#define MAX_PRIVATE_NAME 10
#define MAX_MESSAGE_BODY_LEN 144000
#define MAX_MBOX 1024

struct mailbox {
    int open;
    pthread_mutex_t rlock, wlock;
    unsigned char *held; /* a frame kept back after BUFFER_TOO_SHORT */
    uint32_t held_len;
};

static struct mailbox boxes[MAX_MBOX];
static pthread_once_t once = PTHREAD_ONCE_INIT;

static void init_boxes(void)
{
    for (int i = 0; i < MAX_MBOX; i++) {
        pthread_mutex_init(&boxes[i].rlock, NULL);
        pthread_mutex_init(&boxes[i].wlock, NULL);
    }
}

static struct mailbox *box_of(int mbox)
{
    pthread_once(&once, init_boxes);
    if (mbox < 0 || mbox >= MAX_MBOX || !boxes[mbox].open)
        return NULL;
    return &boxes[mbox];
}

static int write_all(int fd, const void *buf, size_t len)
{
    const unsigned char *p = buf;
    while (len > 0) {
        ssize_t n = send(fd, p, len, MSG_NOSIGNAL);
        if (n < 0 && errno == EINTR)
            continue;
        if (n <= 0)
            return -1;
        p += n;
        len -= (size_t)n;
    }
    return 0;
}

static int read_all(int fd, void *buf, size_t len)
{
    unsigned char *p = buf;
    while (len > 0) {
        ssize_t n = recv(fd, p, len, 0);
        if (n < 0 && errno == EINTR)
            continue;
        if (n <= 0)
            return -1;
        p += n;
        len -= (size_t)n;
    }
    return 0;
}

/* Sends one frame made of a head and an optional body. */
static int send_frame(int fd, const void *head, size_t head_len, const void *body, size_t body_len)
{
    unsigned char len[4];
    uint32_t total = (uint32_t)(head_len + body_len);
    len[0] = total >> 24; len[1] = total >> 16; len[2] = total >> 8; len[3] = total;
    if (write_all(fd, len, 4) || write_all(fd, head, head_len))
        return -1;
    return body_len ? write_all(fd, body, body_len) : 0;
}

/* Reads one frame into a new buffer; NULL when the connection is closed. */
static unsigned char *recv_frame(int fd, uint32_t *out_len)
{
    unsigned char len[4];
    if (read_all(fd, len, 4))
        return NULL;
    uint32_t n = (uint32_t)len[0] << 24 | (uint32_t)len[1] << 16 | (uint32_t)len[2] << 8 | len[3];
    unsigned char *buf = malloc(n + 1);
    if (!buf || read_all(fd, buf, n)) {
        free(buf);
        return NULL;
    }
    buf[n] = 0;
    *out_len = n;
    return buf;
}

static void close_box(int mbox)
{
    struct mailbox *b = &boxes[mbox];
    if (!b->open)
        return;
    b->open = 0;
    free(b->held);
    b->held = NULL;
    shutdown(mbox, SHUT_RDWR);
    close(mbox);
}

/* spread_name is "port", "port@host" or empty for 4803@localhost. */
int SP_connect(const char *spread_name, const char *private_name, int priority, int group_membership,
               int *mbox, char *private_group)
{
    char port[16] = "4803", host[256] = "localhost";
    (void)priority;
    (void)group_membership;
    pthread_once(&once, init_boxes);
    if (spread_name && *spread_name) {
        const char *at = strchr(spread_name, '@');
        size_t plen = at ? (size_t)(at - spread_name) : strlen(spread_name);
        if (plen == 0 || plen >= sizeof port || (at && (!at[1] || strlen(at + 1) >= sizeof host)))
            return ILLEGAL_SPREAD;
        memcpy(port, spread_name, plen);
        port[plen] = 0;
        if (strspn(port, "0123456789") != plen)
            return ILLEGAL_SPREAD;
        if (at)
            strcpy(host, at + 1);
    }
    struct addrinfo hints = {0}, *ai;
    hints.ai_family = AF_INET;
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(host, port, &hints, &ai))
        return ILLEGAL_SPREAD;
    int fd = socket(ai->ai_family, ai->ai_socktype, ai->ai_protocol);
    if (fd < 0 || connect(fd, ai->ai_addr, ai->ai_addrlen) < 0) {
        freeaddrinfo(ai);
        if (fd >= 0)
            close(fd);
        return COULD_NOT_CONNECT;
    }
    freeaddrinfo(ai);
    if (fd >= MAX_MBOX) {
        close(fd);
        return COULD_NOT_CONNECT;
    }

    /* Like Spread, a longer private name is cut to MAX_PRIVATE_NAME characters. */
    char hello[1 + MAX_PRIVATE_NAME];
    size_t nlen = private_name ? strlen(private_name) : 0;
    if (nlen > MAX_PRIVATE_NAME)
        nlen = MAX_PRIVATE_NAME;
    hello[0] = 'C';
    if (nlen)
        memcpy(hello + 1, private_name, nlen);
    uint32_t rlen;
    unsigned char *reply = NULL;
    if (send_frame(fd, hello, 1 + nlen, NULL, 0) || !(reply = recv_frame(fd, &rlen)) || reply[0] != 'A') {
        free(reply);
        close(fd);
        return COULD_NOT_CONNECT;
    }
    if (private_group) {
        strncpy(private_group, (char *)reply + 1, MAX_GROUP_NAME - 1);
        private_group[MAX_GROUP_NAME - 1] = 0;
    }
    free(reply);
    boxes[fd].held = NULL;
    boxes[fd].open = 1;
    *mbox = fd;
    return ACCEPT_SESSION;
}

static int group_op(int mbox, char op, const char *group)
{
    struct mailbox *b = box_of(mbox);
    if (!b)
        return ILLEGAL_SESSION;
    size_t glen = group ? strlen(group) : 0;
    if (glen == 0 || glen >= MAX_GROUP_NAME)
        return ILLEGAL_GROUP;
    char frame[1 + MAX_GROUP_NAME];
    frame[0] = op;
    memcpy(frame + 1, group, glen);
    pthread_mutex_lock(&b->wlock);
    int r = send_frame(mbox, frame, 1 + glen, NULL, 0);
    pthread_mutex_unlock(&b->wlock);
    return r ? CONNECTION_CLOSED : 0;
}

int SP_join(int mbox, const char *group) { return group_op(mbox, 'J', group); }

int SP_leave(int mbox, const char *group) { return group_op(mbox, 'L', group); }

/* Returns the number of bytes sent, as Spread does. */
int SP_multicast(int mbox, int service_type, const char *group, short mess_type, int mess_len, const char *mess)
{
    struct mailbox *b = box_of(mbox);
    if (!b)
        return ILLEGAL_SESSION;
    size_t glen = group ? strlen(group) : 0;
    if (glen == 0 || glen >= MAX_GROUP_NAME)
        return ILLEGAL_GROUP;
    if (mess_len < 0 || mess_len > MAX_MESSAGE_BODY_LEN)
        return MESSAGE_TOO_LONG;
    if (mess_len > 0 && !mess)
        return ILLEGAL_MESSAGE;
    unsigned char head[1 + 4 + 2 + MAX_GROUP_NAME];
    uint32_t st = (uint32_t)service_type;
    head[0] = 'M';
    head[1] = st >> 24; head[2] = st >> 16; head[3] = st >> 8; head[4] = st;
    head[5] = (unsigned short)mess_type >> 8; head[6] = (unsigned char)mess_type;
    memcpy(head + 7, group, glen + 1);
    pthread_mutex_lock(&b->wlock);
    int r = send_frame(mbox, head, 7 + glen + 1, mess, (size_t)mess_len);
    pthread_mutex_unlock(&b->wlock);
    return r ? CONNECTION_CLOSED : mess_len;
}

/* Bytes waiting on the mailbox; a connection the daemon closed gives CONNECTION_CLOSED. */
int SP_poll(int mbox)
{
    struct mailbox *b = box_of(mbox);
    if (!b)
        return ILLEGAL_SESSION;
    if (b->held)
        return (int)b->held_len;
    int n = 0;
    if (ioctl(mbox, FIONREAD, &n) < 0)
        return ILLEGAL_SESSION;
    if (n > 0)
        return n;
    char c;
    if (recv(mbox, &c, 1, MSG_PEEK | MSG_DONTWAIT) == 0) {
        pthread_mutex_lock(&b->rlock);
        close_box(mbox);
        pthread_mutex_unlock(&b->rlock);
        return CONNECTION_CLOSED;
    }
    return 0;
}

/* Waits for the next message; returns its length, or a negative Spread error code. */
int SP_receive(int mbox, int *service_type, char *sender, int max_groups, int *num_groups, char *groups,
               short *mess_type, int *endian_mismatch, int max_mess_len, char *mess)
{
    struct mailbox *b = box_of(mbox);
    if (!b)
        return ILLEGAL_SESSION;
    pthread_mutex_lock(&b->rlock);
    unsigned char *f = b->held;
    uint32_t flen = b->held_len;
    b->held = NULL;
    while (!f) {
        if (!b->open || !(f = recv_frame(mbox, &flen))) {
            close_box(mbox);
            pthread_mutex_unlock(&b->rlock);
            return CONNECTION_CLOSED;
        }
        if (f[0] != 'M' || flen < 9) {
            free(f);
            f = NULL;
        }
    }
    const char *from = (const char *)f + 7;
    const char *group = from + strlen(from) + 1;
    const char *body = group + strlen(group) + 1;
    int len = (int)(flen - (uint32_t)(body - (const char *)f));
    if (max_groups < 1 || len > max_mess_len) {
        /* The message stays queued for a call with room enough. */
        b->held = f;
        b->held_len = flen;
        pthread_mutex_unlock(&b->rlock);
        if (max_groups < 1) {
            *num_groups = -1;
            return GROUPS_TOO_SHORT;
        }
        *endian_mismatch = -len;
        return BUFFER_TOO_SHORT;
    }
    *service_type = (int)((uint32_t)f[1] << 24 | (uint32_t)f[2] << 16 | (uint32_t)f[3] << 8 | f[4]);
    *mess_type = (short)(f[5] << 8 | f[6]);
    *endian_mismatch = 0;
    strncpy(sender, from, MAX_GROUP_NAME);
    strncpy(groups, group, MAX_GROUP_NAME);
    *num_groups = 1;
    memcpy(mess, body, (size_t)len);
    if (len < max_mess_len)
        mess[len] = 0;
    free(f);
    pthread_mutex_unlock(&b->rlock);
    return len;
}

int SP_disconnect(int mbox)
{
    struct mailbox *b = box_of(mbox);
    if (!b)
        return ILLEGAL_SESSION;
    close_box(mbox);
    return 0;
}
