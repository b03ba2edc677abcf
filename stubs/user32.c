/* Stand-in for Windows' user32.dll: Mail asks for the foreground window to parent the sign-in
   prompt; there is no window here. stubs/run builds this as user32.dll.so. */
void *GetForegroundWindow(void) { return 0; }
