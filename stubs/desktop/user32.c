/* Stand-in for the Windows desktop: user32's SystemParametersInfo, which WallpaperService calls
 * (WallpaperService.vb) to set the desktop wallpaper. Linux has no user32; TxnFlow.exe.config maps
 * user32.dll here for Mono. SPI_SETDESKWALLPAPER (0x14) writes the image path it is given (UTF-8,
 * as Mono passes CharSet.Auto strings) to the record file, TXNFLOW_WALLPAPER_RECORD (default:
 * wallpaper.txt in the current directory), and returns success; anything else fails (returns 0). */
#include <stdio.h>
#include <stdlib.h>

int SystemParametersInfo(int uAction, int uParam, const char *lpvParam, int fuWinIni)
{
    const char *record = getenv("TXNFLOW_WALLPAPER_RECORD");
    FILE *f;
    if (uAction != 0x14 || lpvParam == NULL) return 0;
    f = fopen(record ? record : "wallpaper.txt", "w");
    if (f == NULL) return 0;
    fprintf(f, "%s\n", lpvParam);
    return fclose(f) == 0;
}
