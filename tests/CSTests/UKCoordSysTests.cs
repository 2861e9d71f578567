/*
 * Checks with xUnit that UKCoordSys converts latitude, longitude and altitude into easting,
 * northing and height and back again. RoundTrip is the shared helper: it converts a point forward,
 * then back, and compares the results. Systems 2 to 4 are chosen with an empty file name. System 1
 * needs a grid file, which the last test writes into its own temporary folder.
 */
using System;
using System.IO;
using pelrito;
using Xunit;

public class UKCoordSysTests
{
    static void RoundTrip(UKCoordSys cs, double lat, double lng, double alt)
    {
        Assert.True(cs.LatLngAltToENZ(lat, lng, alt, out double e, out double n, out double z));
        Assert.True(cs.ENZToLatLngAlt(e, n, z, out double lat2, out double lng2, out double alt2));
        // Positions must match to six decimal places of a degree, and altitude to three decimal
        // places of a metre.
        Assert.Equal(lat, lat2, 6);
        Assert.Equal(lng, lng2, 6);
        Assert.Equal(alt, alt2, 3);
    }

    [Theory]
    [InlineData(2, 53.35, -6.26)]   // Irish grid, Dublin
    [InlineData(3, 51.9, -8.47)]    // Irish Transverse Mercator, Cork
    [InlineData(4, 52.0, -1.0)]     // web mercator
    public void ConvertsBothWaysForEachSystem(int system, double lat, double lng)
    {
        var cs = new UKCoordSys();
        Assert.True(cs.SetCoordSystem(system, ""));
        RoundTrip(cs, lat, lng, 12.5);
    }

    [Fact]
    public void IrishGridGivesKnownGridReference()
    {
        var cs = new UKCoordSys();
        cs.SetCoordSystem(2, "");
        cs.LatLngAltToENZ(53.3498, -6.2603, 0, out double e, out double n, out _);
        // Dublin, O 159 234 on the Irish grid (within the datum's ~50 m shift that the code applies)
        Assert.InRange(e, 315000, 316500);
        Assert.InRange(n, 233500, 235000);
    }

    [Fact]
    public void System1UsesTheNamedGridFile()
    {
        // The replacements remove "02" and "15" from the random folder name, so the only such
        // digits in later paths are in the file names.
        string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N").Replace("02", "xx").Replace("15", "yy"));
        Directory.CreateDirectory(dir);
        string grid = Path.Combine(dir, "grid.dat");
        using (var w = new BinaryWriter(File.Create(grid)))
            for (int i = 0; i < 100000; i++) { w.Write((short)1000); w.Write((short)2000); w.Write((short)0); }

        var cs = new UKCoordSys();
        // A path to a file that does not exist makes SetCoordSystem return false; the valid grid
        // is then loaded.
        Assert.False(cs.SetCoordSystem(1, Path.Combine(dir, "missing.dat")));
        Assert.True(cs.SetCoordSystem(1, grid));
        // every cell shifts by +101 m east and -58 m north
        cs.LatLngAltToENZ(51.5, -0.12, 10, out double e, out double n, out double z);
        RoundTrip(cs, 51.5, -0.12, 10);
        // A second point far from the first must also round-trip under the same uniform grid.
        RoundTrip(cs, 60.7, -7.5, 10);
        Assert.Equal(10, z, 6);
        Assert.InRange(e, 530000, 531500);
        Assert.InRange(n, 179000, 181000);

        // an OSTN15 file in place of the named 02 file is taken instead, with its height shift (+51.5 m)
        string ostn02 = Path.Combine(dir, "ostn02.dat");
        using (var w = new BinaryWriter(File.Create(Path.Combine(dir, "ostn15.dat"))))
            for (int i = 0; i < 200000; i++) { w.Write((short)1000); w.Write((short)2000); w.Write((short)1500); }
        Assert.True(cs.SetCoordSystem(1, ostn02));
        cs.LatLngAltToENZ(51.5, -0.12, 10, out _, out _, out z);
        // The expected height is 10 m input minus the 51.5 m shift, which gives -41.5.
        Assert.Equal(-41.5, z, 6);
        RoundTrip(cs, 51.5, -0.12, 10);
        Directory.Delete(dir, true);
    }
}
