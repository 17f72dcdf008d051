/* Stand-in for Windows' user32, which is not to be had off Windows. Mono looks for libuser32.so
   beside the program; user32.targets builds this file into it. It holds only the three functions
   that ClassMyCommon.FormControlBoxCustomize calls. There is no Windows system menu here, so
   GetSystemMenu hands back no menu and the other two change nothing. */

int GetSystemMenu(int hWnd, int bRevert) { return 0; }

int DeleteMenu(int hMenu, int nPosition, int wFlags) { return 0; }

int DrawMenuBar(int hWnd) { return 0; }
