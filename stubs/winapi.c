/*
 * Stand-in for the Windows DLLs user32.dll, kernel32.dll and gdi32.dll, which this host does not
 * have: only the clipboard, global memory and metafile calls that ClipboardEx and the Word and
 * Excel stand-ins make. The clipboard lives in this process. Handles are pointer-sized and lie
 * above 4 GB, as they may on 64-bit Windows: HANDLE_BASE plus a slot number plus one. Every handle
 * belongs to the clipboard's data, so EmptyClipboard frees them all.
 * Built as libwinapi.so beside OfficePic.exe; its App.config maps the three DLL names to it.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 64
#define MAX_FORMATS 16
#define HANDLE_BASE ((intptr_t)1 << 32)
#define SLOT(h) blocks[(h) - HANDLE_BASE - 1]

static struct { unsigned char *data; uint32_t size; } blocks[MAX_HANDLES];
static struct { uint32_t format; intptr_t handle; } formats[MAX_FORMATS];
static int format_count;

static intptr_t new_block(const void *src, uint32_t size)
{
    for (int i = 0; i < MAX_HANDLES; i++) {
        if (blocks[i].data == NULL) {
            blocks[i].data = calloc(size ? size : 1, 1);
            if (blocks[i].data == NULL) return 0;
            if (src != NULL) memcpy(blocks[i].data, src, size);
            blocks[i].size = size;
            return HANDLE_BASE + i + 1;
        }
    }
    return 0;
}

static int valid(intptr_t h) { return h > HANDLE_BASE && h <= HANDLE_BASE + MAX_HANDLES && SLOT(h).data != NULL; }

static uint32_t copy_bits(intptr_t h, uint32_t cb, unsigned char *buffer)
{
    if (!valid(h)) return 0;
    if (buffer == NULL) return SLOT(h).size;
    if (cb > SLOT(h).size) cb = SLOT(h).size;
    memcpy(buffer, SLOT(h).data, cb);
    return cb;
}

/* user32 */
int OpenClipboard(intptr_t hwnd) { (void)hwnd; return 1; }
int CloseClipboard(void) { return 1; }

int EmptyClipboard(void)
{
    for (int i = 0; i < MAX_HANDLES; i++) {
        free(blocks[i].data);
        blocks[i].data = NULL;
        blocks[i].size = 0;
    }
    format_count = 0;
    return 1;
}

intptr_t GetClipboardData(uint32_t format)
{
    for (int i = 0; i < format_count; i++)
        if (formats[i].format == format) return formats[i].handle;
    return 0;
}

int IsClipboardFormatAvailable(uint32_t format) { return GetClipboardData(format) != 0; }

intptr_t SetClipboardData(uint32_t format, intptr_t handle)
{
    for (int i = 0; i < format_count; i++) {
        if (formats[i].format == format) {
            formats[i].handle = handle;
            return handle;
        }
    }
    if (format_count == MAX_FORMATS) return 0;
    formats[format_count].format = format;
    formats[format_count++].handle = handle;
    return handle;
}

/* kernel32 */
intptr_t GlobalAlloc(uint32_t flags, size_t bytes) { (void)flags; return new_block(NULL, (uint32_t)bytes); }
size_t GlobalSize(intptr_t h) { return valid(h) ? SLOT(h).size : 0; }
void *GlobalLock(intptr_t h) { return valid(h) ? SLOT(h).data : NULL; }
int GlobalUnlock(intptr_t h) { (void)h; return 0; }

/* gdi32 */
intptr_t SetEnhMetaFileBits(uint32_t size, const unsigned char *data) { return new_block(data, size); }
uint32_t GetEnhMetaFileBits(intptr_t h, uint32_t cb, unsigned char *buffer) { return copy_bits(h, cb, buffer); }
intptr_t SetMetaFileBitsEx(uint32_t size, const unsigned char *data) { return new_block(data, size); }
uint32_t GetMetaFileBitsEx(intptr_t h, uint32_t cb, unsigned char *buffer) { return copy_bits(h, cb, buffer); }
