/* A stand-in for Windows' user32.dll so that the library runs off Windows. It holds only the
 * members that the library and its hosts call: RegisterWindowMessage, PostMessage and GetMessage.
 * Posted messages go to one queue of this process, which GetMessage empties in order; its window
 * and range filters are not applied. Built as libuser32.so by user32.targets. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define FIRST_REGISTERED 0xC000
#define REGISTERED_COUNT 0x4000
#define QUEUE_SIZE 10000
#define WM_QUIT 0x0012

typedef struct {
    intptr_t hwnd;
    uint32_t message;
    intptr_t wParam;
    intptr_t lParam;
    uint32_t time;
    int32_t x, y;
} MSG;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t posted = PTHREAD_COND_INITIALIZER;
static char *names[REGISTERED_COUNT];
static int name_count;
static MSG queue[QUEUE_SIZE];
static int head, count;

int RegisterWindowMessage(const char *name)
{
    int id = 0, i;
    if (name == NULL || *name == '\0')
        return 0;
    pthread_mutex_lock(&lock);
    for (i = 0; i < name_count && strcmp(names[i], name) != 0; i++)
        ;
    if (i == name_count && name_count < REGISTERED_COUNT && (names[i] = strdup(name)) != NULL)
        name_count++;
    if (i < name_count)
        id = FIRST_REGISTERED + i;
    pthread_mutex_unlock(&lock);
    return id;
}

int64_t PostMessage(int hwnd, int msg, int wParam, int lParam)
{
    MSG *m;
    pthread_mutex_lock(&lock);
    if (count == QUEUE_SIZE) {
        pthread_mutex_unlock(&lock);
        return 0;
    }
    m = &queue[(head + count++) % QUEUE_SIZE];
    memset(m, 0, sizeof *m);
    m->hwnd = hwnd;
    m->message = (uint32_t)msg;
    m->wParam = wParam;
    m->lParam = lParam;
    pthread_cond_signal(&posted);
    pthread_mutex_unlock(&lock);
    return 1;
}

int GetMessage(MSG *msg, intptr_t hwnd, uint32_t min, uint32_t max)
{
    pthread_mutex_lock(&lock);
    while (count == 0)
        pthread_cond_wait(&posted, &lock);
    *msg = queue[head];
    head = (head + 1) % QUEUE_SIZE;
    count--;
    pthread_mutex_unlock(&lock);
    return msg->message != WM_QUIT;
}
