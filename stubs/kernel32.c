/* Stand-in for the power supply as kernel32's GetSystemPowerStatus reports it. It reads the five
   numbers "ACLineStatus BatteryFlag BatteryLifePercent BatteryLifeTime BatteryFullLifeTime" from
   powerstatus.txt in the working directory, and returns 0 when that file is missing or malformed. */
#include <stdio.h>

typedef struct {
    unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, SystemStatusFlag;
    int BatteryLifeTime, BatteryFullLifeTime;
} SYSTEM_POWER_STATUS;

int GetSystemPowerStatus(SYSTEM_POWER_STATUS *status)
{
    unsigned int line, flag, percent;
    int life, full, read;
    FILE *file = fopen("powerstatus.txt", "r");

    if (file == NULL)
        return 0;
    read = fscanf(file, "%u %u %u %d %d", &line, &flag, &percent, &life, &full);
    fclose(file);
    if (read != 5)
        return 0;
    status->ACLineStatus = line;
    status->BatteryFlag = flag;
    status->BatteryLifePercent = percent;
    status->SystemStatusFlag = 0;
    status->BatteryLifeTime = life;
    status->BatteryFullLifeTime = full;
    return 1;
}
