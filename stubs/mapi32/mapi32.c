/*
 * STAND-IN for MAPI32.DLL (Simple MAPI), a Windows DLL that is not to be had here.
 * It implements MAPISendMail only, with Simple MAPI's structure layout (ULONG and FLAGS are
 * 32 bits, pointers native). It writes the message as a text file into the folder named by
 * SENDMAIL_OUTBOX (the current folder when unset) and returns SUCCESS_SUCCESS, or
 * MAPI_E_ATTACHMENT_NOT_FOUND when a file does not exist. Nothing is sent.
 * Built by App.vbproj as libMAPI32.DLL.so beside App.dll, where Mono's DllImport finds it.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

typedef uint32_t ULONG;
typedef uint32_t FLAGS;

typedef struct {
    ULONG ulReserved;
    ULONG ulRecipClass;
    char *lpszName;
    char *lpszAddress;
    ULONG ulEIDSize;
    void *lpEntryID;
} MapiRecipDesc;

typedef struct {
    ULONG ulReserved;
    FLAGS flFlags;
    ULONG nPosition;
    char *lpszPathName;
    char *lpszFileName;
    void *lpFileType;
} MapiFileDesc;

typedef struct {
    ULONG ulReserved;
    char *lpszSubject;
    char *lpszNoteText;
    char *lpszMessageType;
    char *lpszDateReceived;
    char *lpszConversationID;
    FLAGS flFlags;
    MapiRecipDesc *lpOriginator;
    ULONG nRecipCount;
    MapiRecipDesc *lpRecips;
    ULONG nFileCount;
    MapiFileDesc *lpFiles;
} MapiMessage;

#define SUCCESS_SUCCESS 0
#define MAPI_E_FAILURE 2
#define MAPI_E_ATTACHMENT_NOT_FOUND 11
#define MAPI_DIALOG 0x8

static const char *text(const char *s) { return s ? s : ""; }

ULONG MAPISendMail(uintptr_t lhSession, uintptr_t ulUIParam, MapiMessage *msg, FLAGS flFlags, ULONG ulReserved)
{
    static const char *classes[] = { "Orig", "To", "CC", "BCC" };
    const char *folder = getenv("SENDMAIL_OUTBOX");
    char path[4096];
    ULONG i;
    int fd;
    FILE *f;

    for (i = 0; i < msg->nFileCount; i++)
        if (access(text(msg->lpFiles[i].lpszPathName), F_OK) != 0)
            return MAPI_E_ATTACHMENT_NOT_FOUND;

    snprintf(path, sizeof path, "%s/mapi-XXXXXX.txt", folder && *folder ? folder : ".");
    if ((fd = mkstemps(path, 4)) < 0 || !(f = fdopen(fd, "w")))
        return MAPI_E_FAILURE;
    fprintf(f, "Mode: %s\n", (flFlags & MAPI_DIALOG) ? "dialog" : "direct");
    fprintf(f, "Subject: %s\n", text(msg->lpszSubject));
    for (i = 0; i < msg->nRecipCount; i++) {
        ULONG c = msg->lpRecips[i].ulRecipClass;
        fprintf(f, "%s: %s\n", c < 4 ? classes[c] : "?", text(msg->lpRecips[i].lpszAddress));
    }
    for (i = 0; i < msg->nFileCount; i++)
        fprintf(f, "File: %s\n", text(msg->lpFiles[i].lpszPathName));
    fprintf(f, "\n%s", text(msg->lpszNoteText));
    fclose(f);
    return SUCCESS_SUCCESS;
}
