/*
 * Stand-in for the device's system library coredll.dll, of which 005 and 006 call DeleteObject
 * on the HBITMAPs they are done with. Under mono an HBITMAP (from Bitmap.GetHbitmap or the
 * SidsWrapper stand-in) is a libgdiplus GpBitmap, so it is disposed there, in the same copy of
 * libgdiplus that System.Drawing uses. Nonzero means the object was deleted.
 */
#include <dlfcn.h>
#include <stddef.h>

int DeleteObject(void *object)
{
    static int (*pGdipDisposeImage)(void *);
    void *lib;

    if (pGdipDisposeImage == NULL && (lib = dlopen("libgdiplus.so.0", RTLD_NOW)) != NULL)
    {
        *(void **)&pGdipDisposeImage = dlsym(lib, "GdipDisposeImage");
    }
    return object != NULL && pGdipDisposeImage != NULL && pGdipDisposeImage(object) == 0;
}
