/*
 * Stand-in for coredll, Windows CE's system library: the GDI drawing calls and the notification
 * LED driver that DaldaLix's Win32Helper imports. There is no device here, so each call returns
 * success and draws nothing. Built by DaldaLix.csproj as libcoredll.so, and as Coredll, the bare
 * name under which Mono looks for the "Coredll" import.
 */
typedef void *HANDLE;

int GradientFill(HANDLE hdc, void *vertex, unsigned int vertexCount, void *mesh, unsigned int meshCount, unsigned int mode) { return 1; }
HANDLE CreatePen(int style, int width, unsigned int color) { return (HANDLE) 1; }
int SetBrushOrgEx(HANDLE hdc, int x, int y, void *previous) { return 1; }
HANDLE CreateSolidBrush(unsigned int color) { return (HANDLE) 1; }
HANDLE SelectObject(HANDLE hdc, HANDLE object) { return (HANDLE) 1; }
int DeleteObject(HANDLE object) { return 1; }
HANDLE GetStockObject(int object) { return (HANDLE) 1; }
int RoundRect(HANDLE hdc, int left, int top, int right, int bottom, int width, int height) { return 1; }
int AlphaBlend(HANDLE hdcDest, int xDest, int yDest, int cxDest, int cyDest, HANDLE hdcSrc, int xSrc, int ySrc, int cxSrc, int cySrc, unsigned int blendFunction) { return 1; }
int BitBlt(HANDLE hdcDest, int xDest, int yDest, int width, int height, HANDLE hdcSrc, int xSrc, int ySrc, unsigned int rop) { return 1; }
int NLedSetDevice(int deviceId, void *info) { return 1; }
