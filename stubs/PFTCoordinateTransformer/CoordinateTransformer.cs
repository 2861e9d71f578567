// Replacement for Trimble's PFTCoordinateTransformer (not served), with just the members 003's
// frmSync calls, handing on to the suite's own pelrito.UKCoordSys (004).
// The settings text (K-GPScoordsys.dat) is, in its plainest form, the UKCoordSys system number
// on its first line (1 OSTN grid, 2 Irish grid, 3 Irish TM, 4 web mercator) and, for system 1,
// the grid file on its second line.
using System;
using pelrito;

namespace PFTCoordinateTransformer
{
    public enum CoordinateTransformerErrorCode
    {
        CoordinateTransformerErrorNone,
        CoordinateTransformerErrorInitializationFailed
    }

    public class CoordinateTransformer
    {
        readonly UKCoordSys _coordSys = new UKCoordSys();
        bool _loaded;

        public CoordinateTransformerErrorCode LoadTransformerSettings(string settings)
        {
            string[] lines = settings.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            int system;
            _loaded = lines.Length > 0 && int.TryParse(lines[0].Trim(), out system) && system >= 1 && system <= 4
                && _coordSys.SetCoordSystem(system, lines.Length > 1 ? lines[1].Trim() : "");
            return _loaded ? CoordinateTransformerErrorCode.CoordinateTransformerErrorNone
                           : CoordinateTransformerErrorCode.CoordinateTransformerErrorInitializationFailed;
        }

        /// <summary>Grid east, north and height to WGS84 latitude, longitude and altitude.</summary>
        public void TransformToWGS84(double east, double north, double height, out double latitude, out double longitude, out double altitude)
        {
            if (!_loaded) throw new InvalidOperationException("No coordinate system loaded");
            _coordSys.ENZToLatLngAlt(east, north, height, out latitude, out longitude, out altitude);
        }
    }
}
