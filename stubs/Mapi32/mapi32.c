/* Stand-in for the mail client behind Simple MAPI (mapi32.dll: MAPISendMail, MAPISendMailW), which
 * LibBrabeTro's clsSimpleMapi and clsMapi call. Built as libmapi32.so, which Mono finds for "mapi32.dll".
 * Instead of opening a compose window it writes each message as a text file into the folder in the
 * environment variable BRABETRO_MAPI_OUTBOX (default /tmp/brabetro-mapi): subject, body, recipients and
 * attachments, one "Key: value" line each. The user's answer in the compose window is the environment
 * variable BRABETRO_MAPI_ANSWER: "cancel" gives MAPI_USER_ABORT. Structures as Simple MAPI lays them out
 * (ULONG is 32 bits). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <sys/stat.h>

typedef uint32_t ULONG;
typedef struct { ULONG ulReserved, ulRecipClass; void *lpszName, *lpszAddress; ULONG ulEIDSize; void *lpEntryID; } MapiRecipDesc;
typedef struct { ULONG ulReserved, flFlags, nPosition; void *lpszPathName, *lpszFileName, *lpFileType; } MapiFileDesc;
typedef struct {
    ULONG ulReserved; void *lpszSubject, *lpszNoteText, *lpszMessageType, *lpszDateReceived, *lpszConversationID;
    ULONG flFlags; MapiRecipDesc *lpOriginator; ULONG nRecipCount; MapiRecipDesc *lpRecips;
    ULONG nFileCount; MapiFileDesc *lpFiles;
} MapiMessage;

enum { SUCCESS_SUCCESS = 0, MAPI_USER_ABORT = 1, MAPI_E_FAILURE = 2, MAPI_E_ATTACHMENT_NOT_FOUND = 11, MAPI_E_BAD_RECIPTYPE = 15 };

/* A string as UTF-8: ANSI strings as they are, wide ones (UTF-16) converted. */
static const char *utf8(const void *s, int wide, char *buf, size_t size)
{
    size_t n = 0;
    if (!s) return "";
    if (!wide) return s;
    for (const uint16_t *w = s; *w && n + 5 < size; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00); w++; }
        if (c < 0x80) buf[n++] = c;
        else if (c < 0x800) { buf[n++] = 0xC0 | c >> 6; buf[n++] = 0x80 | (c & 63); }
        else if (c < 0x10000) { buf[n++] = 0xE0 | c >> 12; buf[n++] = 0x80 | (c >> 6 & 63); buf[n++] = 0x80 | (c & 63); }
        else { buf[n++] = 0xF0 | c >> 18; buf[n++] = 0x80 | (c >> 12 & 63); buf[n++] = 0x80 | (c >> 6 & 63); buf[n++] = 0x80 | (c & 63); }
    }
    buf[n] = 0;
    return buf;
}

static ULONG send_mail(MapiMessage *m, int wide)
{
    const char *answer = getenv("BRABETRO_MAPI_ANSWER");
    if (answer && strcmp(answer, "cancel") == 0) return MAPI_USER_ABORT;
    for (ULONG i = 0; i < m->nRecipCount; i++)
        if (m->lpRecips[i].ulRecipClass > 3) return MAPI_E_BAD_RECIPTYPE;
    for (ULONG i = 0; i < m->nFileCount; i++) {
        char buf[4096];
        if (access(utf8(m->lpFiles[i].lpszPathName, wide, buf, sizeof buf), R_OK) != 0) return MAPI_E_ATTACHMENT_NOT_FOUND;
    }
    const char *dir = getenv("BRABETRO_MAPI_OUTBOX");
    if (!dir || !*dir) dir = "/tmp/brabetro-mapi";
    mkdir(dir, 0777);
    char name[4200]; struct timespec ts; clock_gettime(CLOCK_REALTIME, &ts);
    snprintf(name, sizeof name, "%s/mail-%ld-%09ld-%d.txt", dir, (long)ts.tv_sec, ts.tv_nsec, (int)getpid());
    FILE *f = fopen(name, "w");
    if (!f) return MAPI_E_FAILURE;
    char buf[4096];
    fprintf(f, "Subject: %s\n", utf8(m->lpszSubject, wide, buf, sizeof buf));
    fprintf(f, "Body: %s\n", utf8(m->lpszNoteText, wide, buf, sizeof buf));
    static const char *cls[] = { "From", "To", "Cc", "Bcc" };
    for (ULONG i = 0; i < m->nRecipCount; i++)
        fprintf(f, "%s: %s\n", cls[m->lpRecips[i].ulRecipClass], utf8(m->lpRecips[i].lpszAddress, wide, buf, sizeof buf));
    for (ULONG i = 0; i < m->nFileCount; i++)
        fprintf(f, "Attachment: %s\n", utf8(m->lpFiles[i].lpszPathName, wide, buf, sizeof buf));
    fclose(f);
    return SUCCESS_SUCCESS;
}

ULONG MAPISendMail(uintptr_t session, uintptr_t uiParam, MapiMessage *m, ULONG flags, ULONG reserved) { return send_mail(m, 0); }
ULONG MAPISendMailW(uintptr_t session, uintptr_t uiParam, MapiMessage *m, ULONG flags, ULONG reserved) { return send_mail(m, 1); }
