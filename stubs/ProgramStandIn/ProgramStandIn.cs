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
        string logFile = Path.Combine(Path.GetDirectoryName(exe), "started.log");
        byte[] line = System.Text.Encoding.UTF8.GetBytes(Path.GetFileName(exe) + " " + string.Join(" ", args) + "\n");
        while (true)
        {
            try
            {
                // held exclusively (Mono needs the lock besides the share mode), so that helpers
                // started together do not mix their lines
                using (var log = new FileStream(logFile, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None))
                {
                    log.Lock(0, 1);
                    log.Seek(0, SeekOrigin.End);
                    log.Write(line, 0, line.Length);
                }
                return;
            }
            catch (IOException)
            {
                System.Threading.Thread.Sleep(20);
            }
        }
    }
}
