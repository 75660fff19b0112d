/* Stand-in for the Windows DLL user32.dll: GetDesktopWindow, which src/Signal.vb calls. There is no
 * desktop, so it gives a fixed non-zero handle. Built as libuser32.so, which Mono loads for
 * "user32.dll". */
int GetDesktopWindow(void) {
    return 0x10010;
}
