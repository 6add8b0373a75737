/* Stand-in for the phone's shell library aygshell.dll, for running here. There is no taskbar,
   input panel button or start icon here; SHFullScreen keeps which of them the program has
   shown or hidden. */
#include "stubcommon.h"

#define SHFS_SHOWTASKBAR 0x1
#define SHFS_SHOWSIPBUTTON 0x4
#define SHFS_SHOWSTARTICON 0x10

static unsigned shown = SHFS_SHOWTASKBAR | SHFS_SHOWSIPBUTTON | SHFS_SHOWSTARTICON;

/* Each part has a show bit and, one above it, a hide bit. */
int SHFullScreen(void *hwnd, unsigned state)
{
    for (unsigned show = SHFS_SHOWTASKBAR; show <= SHFS_SHOWSTARTICON; show <<= 2) {
        if (state & show) shown |= show;
        if (state & show << 1) shown &= ~show;
    }
    return hwnd != NULL;
}
