/* Stand-in for shell32.dll's SHGetFileInfo and User32.dll's DestroyIcon, as the install verifier
   calls them (Windows DLLs can't be had under Mono). Built as libshell32.so and libUser32.so,
   which Mono finds on LD_LIBRARY_PATH. The shell's file icons have no counterpart here: every
   file gets a blank 32x32 placeholder. libgdiplus takes an icon handle to be a GDI+ image, so
   the handle is a GDI+ bitmap, which Icon.FromHandle reads and DestroyIcon frees. */
#include <stdint.h>
#include <string.h>

#define SHGFI_ICON 0x100
#define PixelFormat32bppARGB 0x26200A

typedef struct {
    void *hIcon;
    intptr_t iIcon;
    uint32_t dwAttributes;
    char szDisplayName[260];
    char szTypeName[80];
} SHFILEINFO;

int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipDisposeImage(void *image);

intptr_t SHGetFileInfo(const char *path, uint32_t attributes, SHFILEINFO *info, uint32_t size, uint32_t flags)
{
    memset(info, 0, sizeof *info);
    if (flags & SHGFI_ICON)
        if (GdipCreateBitmapFromScan0(32, 32, 0, PixelFormat32bppARGB, NULL, &info->hIcon) != 0)
            return 0;
    return 1;
}

int DestroyIcon(void *icon)
{
    return GdipDisposeImage(icon) == 0;
}
