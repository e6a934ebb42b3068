/* STAND-IN for user32.dll, which Mono lacks: the three calls that globalfunctions.vb declares.
   Built into libuser32.dll.so beside DORDARO.exe, where Mono finds it for "user32.dll".
   No key is ever held down; showing and placing windows is left to Windows Forms itself. */
short GetAsyncKeyState(int nVirtKey) { (void)nVirtKey; return 0; }
void *ShowWindow(void *hWnd, int flag) { (void)hWnd; (void)flag; return 0; }
int SetWindowPos(int hWnd, int hWndInsertAfter, int X, int Y, int cx, int cy, unsigned int uFlags)
{ (void)hWnd; (void)hWndInsertAfter; (void)X; (void)Y; (void)cx; (void)cy; (void)uFlags; return 1; }
