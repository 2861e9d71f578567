// Stand-in for the programs outside the tree that the suite starts (k-mobile.exe, pelritoPower.exe,
// T41_Shutdown.exe, WWANRadioPower.exe, pelritoShockSensor.exe): one program copied under each name.
// It only logs its own file name and arguments to started.log beside it, then ends.
using System;
using System.IO;
using System.Reflection;

static class ProgramStandIn
{
    static void Main(string[] args)
    {
        string exe = Assembly.GetEntryAssembly().Location;
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exe), "started.log"),
            Path.GetFileName(exe) + " " + string.Join(" ", args) + "\n");
    }
}
