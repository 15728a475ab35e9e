/* Stand-in for the Windows user32.dll, which can't be had here: only GetForegroundWindow, which
   the updater calls while an update is extracted. It answers that no window is in front, so none
   of the updater's windows is. The start command builds it as libuser32.so, where Mono finds it. */
void *GetForegroundWindow(void) { return 0; }
