// 001 AWCLibrary and 014 SensorLib through their public wrappers, on the device stand-ins
// (libAWCLib.so, libAWCSensors.so) reading the file that AWC_DEVICE_FILE names.
using System;
using System.IO;
using System.Threading;
using AWCLibrary;
using SensorLib;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// xUnit builds a new instance for each test, so the constructor writes a fresh readings file
/// before every test and Dispose deletes it afterwards.
/// </summary>
public class DeviceTests : IDisposable
{
    readonly string _file = Path.GetTempFileName();

    public DeviceTests()
    {
        Readings("serial=TRM12345", "model=14", "osrevision=1.2.3.5", "osbuild=4321", "cpuspeed=800", "memory=262144",
                 "flash=1048576", "emmc=4194304", "processor=16", "bluetooth=1", "wifi=1", "gps=1", "gpstype=3", "wan=0",
                 "xbay=2,Cirronet 2410", "rfid=1", "rfidtype=2", "scanner=1", "scannertype=5", "keypad=8",
                 "sd=1", "cf=0", "usbhost=1", "cirronet=0", "camera=1", "cameratype=2",
                 "torchavailable=1", "torch=0", "ccx=1", "ccxenabled=1", "ledmute=0",
                 "compass=123.5,120.25,10,-20,30", "accel=1,-2,3", "pitchroll=10.5,-3.25", "orientation=2",
                 "proximity=5", "light=300");
        // The variable is process-wide, and the assembly attribute runs the tests one at a time,
        // so no test can read a file another test has just written.
        Environment.SetEnvironmentVariable("AWC_DEVICE_FILE", _file);
    }

    /// <summary>
    /// Replaces the whole file rather than appending, and ends every line, the last one included,
    /// with a newline.
    /// </summary>
    void Readings(params string[] lines) { File.WriteAllText(_file, string.Join("\n", lines) + "\n"); }

    public void Dispose() { File.Delete(_file); }

    [Fact]
    public void ReadsTheDeviceIdentity()
    {
        Assert.True(AWCLib.GetSerialNumber(out string serial));
        Assert.Equal("TRM12345", serial);
        Assert.Equal(AWCLib.TRIMBLE_MODEL_ID.TRIMBLE_MODEL_JUNO_T41, AWCLib.GetModelNumber());
        AWCLib.GetProductOSRevision(out string revision);
        Assert.Equal("1.2.3.5", revision);
        Assert.Equal(0x01020305u, AWCLib.GetProductOSRevision());
        Assert.Equal(4321u, AWCLib.GetProductOSBuild());
        Assert.Equal(800u, AWCLib.GetCPUSpeed());
        Assert.Equal(262144u, AWCLib.GetMemorySize());
        Assert.Equal(1048576u, AWCLib.GetFlashSize());
        Assert.Equal(4194304u, AWCLib.GetEMMCSize());
        AWCLib.GetProcessorRevision(out string cpu);
        Assert.Equal("AM37x (1.0)", cpu);
    }

    [Fact]
    public void TellsWhichHardwareIsBuiltInOrFitted()
    {
        Assert.True(AWCLib.BuiltInBluetoothAvailable() && AWCLib.BuiltInWiFiAvailable() && AWCLib.BuiltInGPSAvailable());
        Assert.False(AWCLib.BuiltInWanAvailable());
        Assert.Equal(3u, AWCLib.BuiltInGPSType());
        Assert.True(AWCLib.BuiltInXbayInfo(out AWCLib.XBAY_TYPE xbay, out string name));
        Assert.Equal(AWCLib.XBAY_TYPE.XBAY_TYPE_CIRRONET_2410, xbay);
        Assert.Equal("Cirronet 2410", name);
        Assert.True(AWCLib.BuiltInRFIDAvailable() && AWCLib.BuiltInScannerAvailable());
        Assert.Equal(2u, AWCLib.BuiltInRFIDType());
        Assert.Equal(5u, AWCLib.BuiltInScannerType());
        Assert.Equal(AWCLib.KEYPAD_TYPE.R3_KEYPAD_QWERTY_TYPE_8, AWCLib.BuiltInKeypadStyle());
        Assert.True(AWCLib.BuiltInSDAvailable() && AWCLib.BuiltInUSBHostAvailable());
        Assert.False(AWCLib.BuiltInCFAvailable() || AWCLib.BuiltInCirronetAvailable());
        Assert.True(AWCLib.BuiltInCameraAvailable());
        Assert.Equal(AWCLib.TRIMBLE_CAMERA_TYPE.OV5630, AWCLib.GetBuiltInCameraType());
    }

    [Fact]
    public void TheSwitchesKeepTheStateTheyAreSetTo()
    {
        Assert.True(AWCLib.BuiltInFlashlightAvailable());
        // Each switch call returns true on success, and the matching getter then reads back the
        // state that was set.
        Assert.True(AWCLib.SwitchFlashlightState(true));
        Assert.True(AWCLib.GetFlashlightStatus());
        Assert.True(AWCLib.SwitchFlashlightState(false));
        Assert.False(AWCLib.GetFlashlightStatus());
        Assert.True(AWCLib.CcxSupportAvailable());
        Assert.True(AWCLib.EnableCcxSupport(false));
        Assert.False(AWCLib.GetCcxSupportEnabled());
        Assert.True(AWCLib.SetLedMute(true));
        Assert.True(AWCLib.GetLedMuteStatus());
        // Turns the LED mute back off so the readings end in the state the constructor wrote.
        AWCLib.SetLedMute(false);
    }

    [Fact]
    public void AMissingDeviceGivesTheWrappersDefaults()
    {
        Environment.SetEnvironmentVariable("AWC_DEVICE_FILE", _file + ".missing");
        Assert.False(AWCLib.GetSerialNumber(out string serial));
        Assert.Equal("", serial);
        Assert.Equal(AWCLib.TRIMBLE_MODEL_ID.UNKNOWN, AWCLib.GetModelNumber());
        AWCLib.GetProductOSRevision(out string revision);
        Assert.Null(revision);
        Assert.False(AWCLib.BuiltInXbayInfo(out AWCLib.XBAY_TYPE xbay, out string name));
        Assert.Equal(AWCLib.XBAY_TYPE.XBAY_TYPE_NONE, xbay);
        // Init still gives a handle without the device file, but reads through it fail.
        IntPtr compass = Compass.Init();
        Assert.False(Compass.GetHeading(compass, out double heading));
        Compass.Deinit(compass);
    }

    [Fact]
    public void TheCompassGivesHeadingDataAndItsSettings()
    {
        IntPtr compass = Compass.Init();
        Assert.NotEqual(IntPtr.Zero, compass);
        Assert.True(Compass.GetHeading(compass, out double heading));
        // From "compass=123.5,120.25,10,-20,30", the first value is what GetHeading returns and
        // the second is COMPASS_DATA.uHeading. The last three are the raw x, y and z.
        Assert.Equal(123.5, heading);
        Assert.True(Compass.GetData(compass, out Compass.COMPASS_DATA data));
        Assert.Equal(120.25, data.uHeading);
        Assert.Equal(new[] { 10, -20, 30 }, new[] { data.uRawX, data.uRawY, data.uRawZ });
        Assert.True(Compass.SetSamplePeriod(compass, 250));
        Assert.True(Compass.GetSamplePeriod(compass, out uint period));
        Assert.Equal(250u, period);
        Assert.True(Compass.Deinit(compass));
    }

    [Fact]
    public void WaitingEndsOnANewReadingACancelOrTheTimeout()
    {
        IntPtr compass = Compass.Init();
        // The readings do not change within 50 ms, so the wait ends on the timeout.
        Assert.Equal(DEVICE_EVENT.event_timeout, Compass.WaitForEvent(compass, 50));
        // The new reading is written 200 ms later from another thread, after the wait below has
        // begun, so that it can end the wait with event_ok well inside 5000 ms.
        new Thread(() => { Thread.Sleep(200); Readings("compass=90,90,0,0,0"); }).Start();
        Assert.Equal(DEVICE_EVENT.event_ok, Compass.WaitForEvent(compass, 5000));
        // CancelWait is called from a second thread while the first is blocked, which ends that
        // wait with event_canceled instead of the timeout.
        new Thread(() => { Thread.Sleep(200); Compass.CancelWait(compass); }).Start();
        Assert.Equal(DEVICE_EVENT.event_canceled, Compass.WaitForEvent(compass, 5000));
        Compass.Deinit(compass);
    }

    [Fact]
    public void TheAccelerometerGivesVectorPitchRollAndOrientation()
    {
        IntPtr accel = Accelerometer.Init();
        int x = 0, y = 0, z = 0;
        // The values are passed by ref, so they must be initialised before the call.
        Assert.True(Accelerometer.GetVector(accel, ref x, ref y, ref z));
        Assert.Equal(new[] { 1, -2, 3 }, new[] { x, y, z });
        var pr = new Accelerometer.ACCEL_PITCH_AND_ROLL();
        Assert.True(Accelerometer.GetPitchAndRoll(accel, ref pr));
        // 10.5 and -3.25 are exact in float, so the exact equality checks hold.
        Assert.Equal(10.5f, pr.pitch);
        Assert.Equal(-3.25f, pr.roll);
        Assert.Equal(2, Accelerometer.GetOrientation(accel));
        Assert.True(Accelerometer.SetSamplePeriod(accel, 40));
        Accelerometer.GetSamplePeriod(accel, out uint period);
        Assert.Equal(40u, period);
        Accelerometer.Deinit(accel);
    }

    [Fact]
    public void ProximityAndLightLevel()
    {
        IntPtr proximity = Proximity.Init(), light = Photometer.Init();
        // Proximity and light levels come from the proximity=5 and light=300 readings.
        Assert.True(Proximity.Get(proximity, out int near));
        Assert.Equal(5, near);
        Assert.True(Photometer.Get(light, out int lux));
        Assert.Equal(300, lux);
        Proximity.Deinit(proximity);
        Photometer.Deinit(light);
    }
}
