/* Stand-in for the two Windows calls Module1 makes (kernel32's GetConsoleWindow and user32's
 * ShowWindow): there is no console window here, so there is none to hide. */
void *GetConsoleWindow(void) { return 0; }

int ShowWindow(void *window, int show) { return 0; }
