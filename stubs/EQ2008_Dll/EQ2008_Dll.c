/*
 * Stand-in for the LED board vendor's EQ2008_Dll.dll, a Windows DLL that drives the board over the
 * network. It is written in C because EQ2008_DLL.vb reaches it through P/Invoke (Declare ... Lib),
 * and a P/Invoke target must be a native library: Mono loads this one as libEQ2008_Dll.so.
 *
 * It answers every call as a reachable board would, and appends one line per call (function, card,
 * position and size, or text) to EQ2008_Dll.log in the working directory.
 */
#include <stdarg.h>
#include <stdio.h>

typedef struct {
    const char *strFontName;
    int iFontSize;
    int bFontBold;
    int bFontItaic;
    int bFontUnderline;
    int colorFont;
    int iAlignStyle;
    int iVAlignerStyle;
    int iRowSpace;
} User_FontSet;

static int program_count[256];

static void log_line(const char *format, ...)
{
    FILE *log = fopen("EQ2008_Dll.log", "a");
    if (log == NULL)
        return;
    va_list args;
    va_start(args, format);
    vfprintf(log, format, args);
    va_end(args);
    fputc('\n', log);
    fclose(log);
}

/* Adds a program to the card and returns its index. */
int User_AddProgram(int CardID, int bWaitToEnd, int iPlayTime)
{
    int index = program_count[CardID & 0xFF]++;
    log_line("User_AddProgram card=%d wait=%d playtime=%d index=%d", CardID, bWaitToEnd, iPlayTime, index);
    return index;
}

int User_RealtimeConnect(int CardID)
{
    log_line("User_RealtimeConnect card=%d", CardID);
    return 1;
}

int User_RealtimeSendData(int CardID, int x, int y, int iWidth, int iHeight, void *hBitmap)
{
    log_line("User_RealtimeSendData card=%d x=%d y=%d width=%d height=%d bitmap=%s", CardID, x, y, iWidth, iHeight,
             hBitmap != NULL ? "yes" : "no");
    return hBitmap != NULL;
}

int User_RealtimeSendText(int CardID, int x, int y, int iWidth, int iHeight, const char *strText, const User_FontSet *pFontInfo)
{
    log_line("User_RealtimeSendText card=%d x=%d y=%d width=%d height=%d font=%s size=%d color=%06X text=%s", CardID, x, y,
             iWidth, iHeight, pFontInfo->strFontName, pFontInfo->iFontSize, pFontInfo->colorFont, strText);
    return 1;
}

int User_RealtimeDisConnect(int CardID)
{
    log_line("User_RealtimeDisConnect card=%d", CardID);
    return 1;
}
