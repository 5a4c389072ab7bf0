/*
 * Stand-in for RegsvrceDll.dll (regsvrcedll.dll), the device's COM registration library that 007
 * copies into \windows and then calls as Register(path) for the two MrSID libraries. It registers
 * nothing: it appends the path, one line per call, to the file named by REGSVRCE_LOG (default
 * /tmp/regsvrcedll.log), and answers whether that file is there.
 */
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

int Register(const char *dllPath)
{
    const char *name = getenv("REGSVRCE_LOG");
    FILE *log = fopen(name ? name : "/tmp/regsvrcedll.log", "a");
    if (log)
    {
        fprintf(log, "%s\n", dllPath);
        fclose(log);
    }
    return access(dllPath, F_OK) == 0;
}
