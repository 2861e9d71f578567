// One short example for each library, run against this machine's stand-ins:
//   mono out/Examples.exe 001|004|009|014 [tracker url]
using System;
using AWCLibrary;
using obraNex;
using pelrito;
using SensorLib;

static class Examples
{
    static void Main(string[] args)
    {
        switch (args[0])
        {
            case "001":   // device facts from the AWCLib stand-in
                AWCLib.GetSerialNumber(out string serial);
                AWCLib.GetProductOSRevision(out string revision);
                Console.WriteLine($"{AWCLib.GetModelNumber()} serial {serial}, OS {revision} build {AWCLib.GetProductOSBuild()}, {AWCLib.GetCPUSpeed()} MHz, {AWCLib.GetMemorySize()} KB");
                break;
            case "004":   // a point on the Irish grid and back
                var grid = new UKCoordSys();
                grid.SetCoordSystem(2, "");
                grid.LatLngAltToENZ(53.3498, -6.2603, 10, out double e, out double n, out double z);
                grid.ENZToLatLngAlt(e, n, z, out double lat, out double lng, out double alt);
                Console.WriteLine($"E {e:0.000} N {n:0.000} -> {lat:0.000000}, {lng:0.000000}");
                break;
            case "009":   // an alert to the tracker, and its acknowledgement
                var tracker = new Tracker();
                var done = new System.Threading.ManualResetEvent(false);
                tracker.QueueChanged += (s, a) => { Console.WriteLine(((QueueChangedEventArgs)a).sStatus); done.Set(); };
                tracker.SetServer(args[1]);
                tracker.PostURL("Tracker/kmobileAlert?&msgId=7");
                done.WaitOne(10000);
                break;
            case "014":   // compass heading, pitch and roll from the AWCSensors stand-in
                IntPtr compass = Compass.Init(), accel = Accelerometer.Init();
                Compass.GetHeading(compass, out double heading);
                var pr = new Accelerometer.ACCEL_PITCH_AND_ROLL();
                Accelerometer.GetPitchAndRoll(accel, ref pr);
                Console.WriteLine($"heading {heading}, pitch {pr.pitch}, roll {pr.roll}");
                Compass.Deinit(compass);
                Accelerometer.Deinit(accel);
                break;
        }
    }
}
