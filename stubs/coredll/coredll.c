/* Stand-in for coredll, the Windows CE system library that ServerGUI.vb declares functions of.
 * Mono finds this file as coredll (libcoredll.so). It holds keybd_event only, the one function
 * that is called, and writes one line per call to standard error instead of pressing a key. */
#include <stdio.h>

void keybd_event(unsigned char bVk, unsigned char bScan, int dwFlags, int dwExtraInfo)
{
    fprintf(stderr, "keybd_event: key 0x%02X flags 0x%X\n", bVk, dwFlags);
}
