/* Stand-in for Windows' driver installer (setupapi.dll), which can't be had here. It exports only
 * SetupCopyOEMInfA, which DriverInstall calls: the named .inf file (backslashes read as '/') is copied into
 * the folder that the environment variable DRIVER_STORE names, standing for the driver store. When the file
 * is missing or can't be read, nothing is copied and it returns FALSE. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

int SetupCopyOEMInfA(const char *sourceInfFileName, const char *oemSourceMediaLocation, int64_t oemSourceMediaType,
                     int64_t copyStyle, char *destinationInfFileName, int64_t destinationInfFileNameSize,
                     int64_t *requiredSize, char *destinationInfFileNameComponent)
{
    const char *store = getenv("DRIVER_STORE");
    char source[4096], destination[4096], *p, *name, *data = NULL;
    long size = 0;
    size_t n;
    FILE *f;
    if (!store || !sourceInfFileName)
        return 0;
    snprintf(source, sizeof source, "%s", sourceInfFileName);
    for (p = source; *p; p++)
        if (*p == '\\')
            *p = '/';
    if (!(f = fopen(source, "rb")))
        return 0;
    while ((data = realloc(data, size + 4096)) && (n = fread(data + size, 1, 4096, f)) > 0)
        size += n;
    if (!data || ferror(f)) {
        fclose(f);
        free(data);
        return 0;
    }
    fclose(f);
    name = strrchr(source, '/') ? strrchr(source, '/') + 1 : source;
    mkdir(store, 0755);
    snprintf(destination, sizeof destination, "%s/%s", store, name);
    if (!(f = fopen(destination, "wb"))) {
        free(data);
        return 0;
    }
    fwrite(data, 1, size, f);
    fclose(f);
    free(data);
    return 1;
}
