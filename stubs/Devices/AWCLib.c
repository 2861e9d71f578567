/* Stand-in for the Trimble handheld's AWCLib.dll (Mono loads libAWCLib.so for it): the device
 * facts come from the readings file (device.h); the flashlight, CCX and LED-mute switches keep the
 * state they were last set to, starting from the file's torch, ccxenabled and ledmute. */
#include <stdint.h>
#include "device.h"

static int torch = -1, ccx = -1, ledmute = -1;

static int state(int *value, const char *key)
{
    if (*value < 0) *value = number(key) != 0;
    return *value;
}

int GetSerialNumber(char *serial, int size)
{
    return reading("serial", serial, size);
}

/* "1.2.3.5" packs into one byte a part, the first in the top byte. */
uint32_t GetProductOSRevision(void)
{
    char value[64];
    unsigned a = 0, b = 0, c = 0, d = 0;
    if (!reading("osrevision", value, sizeof value)) return 0;
    sscanf(value, "%u.%u.%u.%u", &a, &b, &c, &d);
    return (a & 0xff) << 24 | (b & 0xff) << 16 | (c & 0xff) << 8 | (d & 0xff);
}

uint32_t GetProductOSBuild(void) { return number("osbuild"); }
uint32_t GetCPUSpeed(void) { return number("cpuspeed"); }
uint32_t GetMemorySize(void) { return number("memory"); }
uint32_t GetProcessorRevision(void) { return number("processor"); }
uint32_t GetFlashSize(void) { return number("flash"); }
uint32_t GetEMMCSize(void) { return number("emmc"); }
uint32_t GetModelNumber(void) { return number("model"); }
int BuiltInBluetoothAvailable(void) { return number("bluetooth") != 0; }
int BuiltInWiFiAvailable(void) { return number("wifi") != 0; }
int BuiltInGPSAvailable(void) { return number("gps") != 0; }
uint32_t BuiltInGPSType(void) { return number("gpstype"); }
int CardportCameraAvailable(void) { return number("camera") != 0; }
uint32_t GetCardportCameraType(void) { return number("cameratype"); }
int BuiltInWanAvailable(void) { return number("wan") != 0; }
int CardportSDAvailable(void) { return number("sd") != 0; }
int CardportCFAvailable(void) { return number("cf") != 0; }
int CardportUSBHostAvailable(void) { return number("usbhost") != 0; }
int CardportCirronetAvailable(void) { return number("cirronet") != 0; }
int BuiltInRFIDAvailable(void) { return number("rfid") != 0; }
uint32_t BuiltInRFIDType(void) { return number("rfidtype"); }
int BuiltInScannerAvailable(void) { return number("scanner") != 0; }
uint32_t BuiltInScannerType(void) { return number("scannertype"); }
unsigned char BuiltInKeypadStyle(void) { return number("keypad"); }

/* xbay=<type>,<name> */
int BuiltInXbayInfo(uint32_t *type, char *name, uint32_t *size)
{
    char value[128];
    char *comma;
    if (!reading("xbay", value, sizeof value)) return 0;
    comma = strchr(value, ',');
    *type = atoi(value);
    snprintf(name, *size, "%s", comma ? comma + 1 : "");
    *size = strlen(name);
    return 1;
}

int CardportTorchAvailable(void) { return number("torchavailable") != 0; }
int GetCardportTorchStatus(void) { return state(&torch, "torch"); }
int CardportSwitchTorchState(int on)
{
    if (!CardportTorchAvailable()) return 0;
    torch = on != 0;
    return 1;
}

int CcxSupportAvailable(void) { return number("ccx") != 0; }
int GetCcxSupportEnabled(void) { return state(&ccx, "ccxenabled"); }
int EnableCcxSupport(int on)
{
    if (!CcxSupportAvailable()) return 0;
    ccx = on != 0;
    return 1;
}

int GetLedMuteStatus(void) { return state(&ledmute, "ledmute"); }
int SetLedMute(int on)
{
    ledmute = on != 0;
    return 1;
}
