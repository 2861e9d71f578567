/*
 * Converts between latitude, longitude and height in degrees and grid eastings and northings,
 * using one of four modes chosen by SetCoordSystem. SetCoordSystem must run first: it fills the
 * shared projection constants and the mode, and for mode 1 it picks a binary correction grid.
 * LatLngAltToENZ and ENZToLatLngAlt dispatch on that mode to one of three paths: a transverse
 * Mercator series pair (LatLngToTM/TMToLatLng), a variant that adds or removes shifts bilinearly
 * interpolated from the correction grid, or plain scaling. The inverse routines find latitude by
 * iterating calcM, the meridional arc series shared with the forward methods. The grid file is
 * opened and closed again on every mode-1 conversion.
 */
using System;
using System.IO;

namespace pelrito
{
    public class UKCoordSys
    {
        /// <summary>
        /// Mode set by SetCoordSystem: 1 uses the correction grid, 2 and 3 use the transverse
        /// Mercator series with different constants, and 4 scales degrees linearly. It is 0 until
        /// set, which makes both public conversions return false.
        /// </summary>
        private int _iSystem;
        /// <summary>
        /// Path of the binary correction grid, opened again for every mode-1 conversion.
        /// </summary>
        private string _sCorrectionFile;
        /// <summary>
        /// True when a file with "15" in place of "02" in its name was found. It switches to a
        /// 1000-unit cell with 701 records per row and makes heights use the interpolated vertical
        /// shift.
        /// </summary>
        private bool _bOSTN15;

        /// <summary>
        /// Projection constants shared by every series method: scale factor, true-origin latitude
        /// and longitude in radians, false easting and northing, semi-major axis and eccentricity
        /// squared. Mode 4 never sets them.
        /// </summary>
        private double NGSF;
        private double NGLAT;
        private double NGLNG;
        private double NGE;
        private double NGN;
        private double NGSM;
        private double NGECC;

        /// <summary>
        /// One corner of a grid cell: its three decoded shifts and the record index it was read
        /// from. The shifts stay 0 when the record is not read.
        /// </summary>
        private class sData
        {
            public double shE;
            public double shN;
            public double shZ;
            public long rec;
        }

        private bool LatLngToOSTN02(double dLat, double dLng, double dAlt, out double dE, out double dN, out double dZ)
        {
            // latitude and Longitude need converting to radians
            double latr, lngr, a, b, c, n, rho, k, f1, f2, f3, f4, N, E, p, q, r;

            latr = (dLat * Math.PI / 180.0);
            lngr = (dLng * Math.PI / 180.0);


            // a  = grid scale factor on central meridian, n = (a-b)/(a+b) where a and b
            // are the semi-major and semi-minor axes of the spheroid. F0 is central meridian
            // scale factor, f_1-f_4 are same as above, N is northing relative to true origin, 
            // N0, k is scale factor on parallel of true origin, a, b and e as above, rho is 
            // radius of meridian at latitude fi, E is eastings relative to true origin, E0.

            n = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            // n holds the semi-minor axis derived from NGSM and NGECC. a is the ratio (major −
            // minor)/(major + minor), which drives the meridional arc series.
            a = ((NGSM - n) / (NGSM + n));
            b = NGSM * NGSF * Math.Pow(1 - (NGECC * (Math.Pow(Math.Sin(latr), 2))), -0.5); // nu radius in the prime vertical
            c = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * (Math.Pow(Math.Sin(latr), 2)), -1.5); // rho in the prime vertical
            // Despite its name, rho holds b/c − 1, the η² term of the series, not a radius.
            rho = b / c - 1;
            // Calculate meridional arc distance, M
            f1 = (1 + a + (5.0 / 4.0 * Math.Pow(a, 2)) + (5.0 / 4.0 * Math.Pow(a, 3))) * (latr - NGLAT);
            f2 = ((3 * a) + (3 * (Math.Pow(a, 2))) + (21.0 / 8.0 * (Math.Pow(a, 3)))) * Math.Sin(latr - NGLAT) * (Math.Cos(latr + NGLAT));
            f3 = (15.0 / 8.0 * (Math.Pow(a, 2)) + (15.0 / 8.0 * (Math.Pow(a, 3)))) * Math.Sin(2 * (latr - NGLAT)) * (Math.Cos(2 * (latr + NGLAT)));
            f4 = (35.0 / 24.0) * ((Math.Pow(a, 3)) * (Math.Sin(3 * (latr - NGLAT))) * (Math.Cos(3 * (latr + NGLAT))));
            // k is the meridional arc from the true-origin latitude to latr; adding the false
            // northing gives the northing on the central meridian before the longitude terms.
            k = ((n * NGSF) * (f1 - f2 + f3 - f4)); // Meridional Arc
            N = k + NGN;

            // Calculate Northing, N
            p = (0.5 * b) * (Math.Sin(latr)) * (Math.Cos(latr));
            q = ((1.0 / 24.0 * b) * (Math.Sin(latr)) * (Math.Pow((Math.Cos(latr)), 3)) * (5 - ((Math.Pow(Math.Tan(latr), 2))) + (9 * rho)));
            r = ((b / 720) * (Math.Sin(latr)) * (Math.Pow((Math.Cos(latr)), 5)) * (61 - (58 * (Math.Pow(Math.Tan(latr), 2))) + (Math.Pow(Math.Tan(latr), 4))));
            // Easting and the remaining northing terms are power series in the longitude
            // difference from the central meridian. Odd powers build the easting here, and even
            // powers correct the northing on the next line.
            E = NGE + (b * (Math.Cos(latr)) * (lngr - NGLNG)) + ((b / 6) * (Math.Pow((Math.Cos(latr)), 3)) * (((b / c) - (Math.Pow(Math.Tan(latr), 2)))) * (Math.Pow((lngr - NGLNG), 3))) + (((b / 120) * (Math.Pow((Math.Cos(latr)), 5)) * (5 - (18 * (Math.Pow(Math.Tan(latr), 2))) + (Math.Pow(Math.Tan(latr), 4)) + (14 * rho) - (58 * (Math.Pow(Math.Tan(latr), 2)) * (rho)))) * (Math.Pow((lngr - NGLNG), 5)));
            N += p * (Math.Pow((lngr - NGLNG), 2)) + q * (Math.Pow((lngr - NGLNG), 4)) + r * (Math.Pow((lngr - NGLNG), 6));

            double xm, ym, xmr, ymr, xd, yd;
            long iRec, iRec1, iRec2, iRec3, iRec4;
            long ii, jj;
            FileStream cfile;
            BinaryReader binreader;

            sData[] osSData = new sData[4];
            for (int i = 0; i < osSData.Length; i++) { osSData[i] = new sData(); }

            // Read OSTN02 data
            cfile = File.Open(this._sCorrectionFile, FileMode.Open, FileAccess.Read);
            binreader = new BinaryReader(cfile);

            // xm is the cell size in grid units, iRec the records per row, and jj the bytes per
            // record (three Int16 values).
            xm = 5000; iRec = 141; jj = 6;
            if (_bOSTN15)
            {
                xm = 1000;
                iRec = 701;
                jj = 6;
            }
            ym = xm;

            // Truncating gives the cell's south-west corner. Example in the default layout: E =
            // 412345 and N = 234567 give iRec1 = 82 and iRec2 = 46.
            iRec1 = (long)(E / xm);
            iRec2 = (long)(N / ym);
            iRec3 = 0; iRec4 = 0;


            // Corners are read in the order SW, SE, NE, NW: iRec4 steps one column east and iRec3
            // one row north. The interpolation weights below rely on this order.
            for (ii = 0; ii <= 3; ii++)
            {
                switch (ii)
                {
                    case 0:
                        iRec4 = 0;
                        iRec3 = 0;
                        break;
                    case 1:
                        iRec4 = 1;
                        iRec3 = 0;
                        break;
                    case 2:
                        iRec4 = 1;
                        iRec3 = 1;
                        break;
                    case 3:
                        iRec4 = 0;
                        iRec3 = 1;
                        break;
                }

                // Row-major index. Continuing the example, SW = 82 + 46 × 141 = 6568, read at byte
                // 6568 × 6 = 39408, and NE = 83 + 47 × 141 = 6710.
                osSData[ii].rec = iRec1 + iRec4 + ((iRec2 + iRec3) * (iRec));

                // Records at index 0, or starting at or past the end of the file, are skipped,
                // leaving that corner's shifts at 0.
                if ((osSData[ii].rec > 0) && (osSData[ii].rec * jj < cfile.Length))
                {
                    binreader.BaseStream.Position = osSData[ii].rec * jj;
                    short iE = binreader.ReadInt16();
                    short iN = binreader.ReadInt16();
                    short iZ = binreader.ReadInt16();

                    // Stored values are thousandths plus a fixed offset per axis, so a raw 0
                    // decodes to 100, −60 and 50.
                    osSData[ii].shE = Convert.ToDouble(iE) / 1000.0 + 100.0;
                    osSData[ii].shN = Convert.ToDouble(iN) / 1000.0 - 60.0;
                    osSData[ii].shZ = Convert.ToDouble(iZ) / 1000.0 + 50.0;
                }
            }


            binreader.Close();
            cfile.Close();

            // From here on, xm and ym are reused as fractions within the cell in [0, 1). In the
            // example xd = 2345 gives xm = 0.469, and yd = 4567 gives ym = 0.9134.
            xd = E - (iRec1 * xm);
            yd = N - (iRec2 * ym);
            xm = xd / xm;
            ym = yd / ym;

            //Calculate shift using Bi Linear Interpolation Method (BILIP)           
            xmr = (1 - xm) * (1 - ym) * osSData[0].shE + (xm) * (1 - ym) * (osSData[1].shE) + xm * ym * osSData[2].shE + (1 - xm) * ym * osSData[3].shE;
            // The same weights apply to every axis: each corner is weighted by the area of the
            // opposite sub-rectangle. The four weights sum to 1, and at a corner the result equals
            // that corner's shift.
            ymr = (1 - xm) * (1 - ym) * osSData[0].shN + (xm) * (1 - ym) * (osSData[1].shN) + xm * ym * osSData[2].shN + (1 - xm) * ym * osSData[3].shN;
            double zc = (1 - xm) * (1 - ym) * osSData[0].shZ + (xm) * (1 - ym) * (osSData[1].shZ) + xm * ym * osSData[2].shZ + (1 - xm) * ym * osSData[3].shZ;

            dE = E + xmr;
            dN = N + ymr;
            dZ = dAlt;
            // Height passes through unchanged for the older layout. With _bOSTN15 the interpolated
            // vertical shift is subtracted, and OSTN02ToLatLngAlt adds it back.
            if (_bOSTN15) { dZ -= zc; }

            return true;
        }

        /// <summary>
        /// Inverse of LatLngToOSTN02. It finds the cell directly from the given shifted coordinates
        /// without refining it, removes the interpolated shifts, and then inverts the projection
        /// the same way TMToLatLng does.
        /// </summary>
        private bool OSTN02ToLatLngAlt(double dE, double dN, double dZ, out double dLat, out double dLng, out double dAlt)
        {
            double latr, a, b, c, d, n, p, _e, _n, xm, ym, xd, yd, xf, yf, p1, p2, p3, p4, p5, p6, p7, fi, lngr, xmr = 0, ymr = 0, zc = 0;

            sData[] osSData = new sData[4];
            for (int i = 0; i < osSData.Length; i++) { osSData[i] = new sData(); }
            
            long iRec, iRec1, iRec2, iRec3, iRec4;
            long ii, jj;
            FileStream cfile;
            BinaryReader binreader;

            _e = dE;
            _n = dN;

            // Read OSTN02 data
            cfile = File.Open(this._sCorrectionFile, FileMode.Open, FileAccess.Read);
            binreader = new BinaryReader(cfile);

            xm = 5000; iRec = 141; jj = 6;
            if (_bOSTN15)
            {
                xm = 1000;
                iRec = 701;
                jj = 6;
            }
            ym = xm;

            iRec1 = (long)(_e / xm);
            iRec2 = (long)(_n / ym);
            iRec3 = 0; iRec4 = 0;


            for (ii = 0; ii <= 3; ii++)
            {
                switch (ii)
                {
                    case 0:
                        iRec4 = 0;
                        iRec3 = 0;
                        break;
                    case 1:
                        iRec4 = 1;
                        iRec3 = 0;
                        break;
                    case 2:
                        iRec4 = 1;
                        iRec3 = 1;
                        break;
                    case 3:
                        iRec4 = 0;
                        iRec3 = 1;
                        break;
                }

                osSData[ii].rec = iRec1 + iRec4 + ((iRec2 + iRec3) * (iRec));

                if ((osSData[ii].rec > 0) && (osSData[ii].rec * jj < cfile.Length))
                {
                    binreader.BaseStream.Position = osSData[ii].rec * jj;
                    short iE = binreader.ReadInt16();
                    short iN = binreader.ReadInt16();
                    short iZ = binreader.ReadInt16();

                    osSData[ii].shE = Convert.ToDouble(iE) / 1000.0 + 100.0;
                    osSData[ii].shN = Convert.ToDouble(iN) / 1000.0 - 60.0;
                    osSData[ii].shZ = Convert.ToDouble(iZ) / 1000.0 + 50.0;

                    // The interpolation is recomputed after each corner is read. The shifts kept
                    // are therefore those computed after the last corner read, using whatever
                    // corners were loaded by then; if no corner is read, all shifts stay 0.
                    xd = _e - (iRec1 * xm);
                    yd = _n - (iRec2 * ym);
                    xf = xd / xm;
                    yf = yd / ym;

                    xmr = (1 - xf) * (1 - yf) * osSData[0].shE + (xf) * (1 - yf) * (osSData[1].shE) + xf * yf * osSData[2].shE + (1 - xf) * yf * osSData[3].shE;
                    ymr = (1 - xf) * (1 - yf) * osSData[0].shN + (xf) * (1 - yf) * (osSData[1].shN) + xf * yf * osSData[2].shN + (1 - xf) * yf * osSData[3].shN;
                    zc = (1 - xf) * (1 - yf) * osSData[0].shZ + (xf) * (1 - yf) * (osSData[1].shZ) + xf * yf * osSData[2].shZ + (1 - xf) * yf * osSData[3].shZ;
                }
            }

            binreader.Close();
            cfile.Close();

            double Nc, Ec;
            // The shifts are subtracted here, reversing the addition in LatLngToOSTN02.
            Nc = _n - ymr;
            Ec = _e - xmr;

            // Calculate location
            // Calculate latitude
            c = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            n = (NGSM - c) / (NGSM + c);

            // The first guess treats the northing offset as arc length on a circle of radius
            // NGSM·NGSF. Each loop step adds the arc still missing, converted back to an angle the
            // same way.
            fi = (Nc - NGN) / (NGSM * NGSF) + NGLAT;
            p = calcM(n, fi);

            // Stops once calcM's arc matches the target within 0.001 grid units; there is no cap
            // on the number of iterations.
            while (Math.Abs(Nc - NGN - p) >= 0.001)
            {
                fi = ((Nc - NGN) - p) / (NGSM * NGSF) + fi;
                p = calcM(n, fi);
            }

            a = NGSM * NGSF * Math.Pow((1 - NGECC * (Math.Pow(Math.Sin(fi), 2))), -0.5);
            b = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * (Math.Pow(Math.Sin(fi), 2))), -1.5);

            // a and b are the prime-vertical and meridian radii scaled by NGSF at the footpoint
            // latitude fi; d is their ratio minus 1.
            d = a / b - 1.0;
            p1 = Math.Tan(fi) / (2 * b * a);
            p2 = (Math.Tan(fi) / (24 * b * (Math.Pow(a, 3))) * (5.0 + 3 * (Math.Pow(Math.Tan(fi), 2)) + d - 9 * (Math.Pow(Math.Tan(fi), 2)) * d));
            p3 = (Math.Tan(fi) / (720 * b * (Math.Pow(a, 5))) * (61 + 90 * (Math.Pow(Math.Tan(fi), 2)) + 45 * (Math.Pow(Math.Tan(fi), 4))));

            p4 = (1 / Math.Cos(fi) / a);
            p5 = (1 / Math.Cos(fi) / (6 * Math.Pow(a, 3)) * ((a / b) + 2 * (Math.Pow(Math.Tan(fi), 2))));
            p6 = (1 / Math.Cos(fi) / (120 * Math.Pow(a, 5)) * (5 + 28 * (Math.Pow(Math.Tan(fi), 2)) + (24 * (Math.Pow(Math.Tan(fi), 4)))));
            p7 = (1 / Math.Cos(fi) / (5040 * Math.Pow(a, 7)) * (61 + 662 * (Math.Pow(Math.Tan(fi), 2)) + (1320 * (Math.Pow(Math.Tan(fi), 4))) + (720 * (Math.Pow(Math.Tan(fi), 6)))));

            // Latitude is the footpoint latitude corrected by even powers of the easting offset,
            // and longitude is the central meridian plus odd powers. Both are in radians until
            // converted below.
            latr = fi - (p1 * (Math.Pow((Ec - NGE), 2))) + p2 * Math.Pow((Ec - NGE), 4) - p3 * Math.Pow((Ec - NGE), 6);
            dLat = latr;
            lngr = NGLNG + p4 * (Ec - NGE) - p5 * Math.Pow((Ec - NGE), 3) + p6 * Math.Pow((Ec - NGE), 5) - p7 * Math.Pow((Ec - NGE), 7);
            dLng = lngr;

            dLat = dLat * 180 / Math.PI;
            dLng = dLng * 180 / Math.PI;

            dAlt = dZ;
            // For the 2015 layout, the vertical shift removed on the forward path is added back.
            if (_bOSTN15) { dAlt += zc; }

            return true;
        }

        /// <summary>
        /// Plain transverse Mercator projection from degrees to grid units, using the constants set
        /// by SetCoordSystem. Modes 2 and 3 share it, and it always returns true.
        /// </summary>
        private bool LatLngToTM(double dLat, double dLng, out double dE, out double dN)
        {
            double latr, lngr, a, b, c, n, rho, k, f1, f2, f3, f4, N, E, p, q, r;

            latr = (dLat * Math.PI / 180.0);
            lngr = (dLng * Math.PI / 180.0);

            // Now go through full calculations

            // a  = grid scale factor on central meridian, n = (a-b)/(a+b) where a and b
            // are the semi-major and semi-minor axes of the spheroid. F0 is central meridian
            // scale factor, f_1-f_4 are same as above, N is northing relative to true origin, 
            // N0, k is scale factor on parallel of true origin, a, b and e as above, rho is 
            // radius of meridian at latitude fi, E is eastings relative to true origin, E0.

            n = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            a = ((NGSM - n) / (NGSM + n));
            b = NGSM * NGSF * Math.Pow(1 - NGECC * (Math.Pow(Math.Sin(latr), 2)), -0.5); // nu radius in the prime vertical
            c = NGSM * NGSF * (1 - NGECC) * Math.Pow(1 - NGECC * (Math.Pow(Math.Sin(latr), 2)), -1.5); // rho in the prime vertical
            rho = b / c - 1;

            // Calculate meridional arc distance, M
            f1 = (1 + a + (5.0 / 4.0 * Math.Pow(a, 2)) + (5.0 / 4.0 * Math.Pow(a, 3))) * (latr - NGLAT);
            f2 = ((3 * a) + (3 * (Math.Pow(a, 2))) + (21.0 / 8.0 * (Math.Pow(a, 3)))) * Math.Sin(latr - NGLAT) * (Math.Cos(latr + NGLAT));
            f3 = (15.0 / 8.0 * (Math.Pow(a, 2)) + (15.0 / 8.0 * (Math.Pow(a, 3)))) * Math.Sin(2 * (latr - NGLAT)) * (Math.Cos(2 * (latr + NGLAT)));
            f4 = (35.0 / 24.0) * ((Math.Pow(a, 3)) * (Math.Sin(3 * (latr - NGLAT))) * (Math.Cos(3 * (latr + NGLAT))));
            k = ((n * NGSF) * (f1 - f2 + f3 - f4));
            N = k + NGN;

            // Calculate Northing, N
            p = (0.5 * b) * (Math.Sin(latr)) * (Math.Cos(latr));
            q = ((1.0 / 24.0 * b) * (Math.Sin(latr)) * (Math.Pow((Math.Cos(latr)), 3)) * (5 - ((Math.Pow(Math.Tan(latr), 2))) + (9 * rho)));
            r = ((b / 720) * (Math.Sin(latr)) * (Math.Pow((Math.Cos(latr)), 5)) * (61 - (58 * (Math.Pow(Math.Tan(latr), 2))) + (Math.Pow(Math.Tan(latr), 4))));

            E = NGE + (b * (Math.Cos(latr)) * (lngr - NGLNG)) + ((b / 6) * (Math.Pow((Math.Cos(latr)), 3)) * (((b / c) - (Math.Pow(Math.Tan(latr), 2)))) * (Math.Pow((lngr - NGLNG), 3))) + (((b / 120) * (Math.Pow((Math.Cos(latr)), 5)) * (5 - (18 * (Math.Pow(Math.Tan(latr), 2))) + (Math.Pow(Math.Tan(latr), 4)) + (14 * rho) - (58 * (Math.Pow(Math.Tan(latr), 2)) * (rho)))) * (Math.Pow((lngr - NGLNG), 5)));
            N = N + p * (Math.Pow((lngr - NGLNG), 2)) + q * (Math.Pow((lngr - NGLNG), 4)) + r * (Math.Pow((lngr - NGLNG), 6));

            dE = E;
            dN = N;

            return true;
        }

        /// <summary>
        /// Inverse of LatLngToTM: finds the footpoint latitude by iterating calcM, then applies
        /// series in the easting offset to get latitude and longitude.
        /// </summary>
        private bool TMToLatLng(double dE, double dN, out double dLat, out double dLng)
        {
            double a, b, c, d, e, f, g, h, i, j, k, l, m, n, o, p, q, r;
            double offsetE, offsetN;

            // Both offsets are 0, so CalcE and CalcN equal the inputs.
            offsetE = 0;
            offsetN = 0;

            g = dE;
            h = dN;

            double CalcE = g - (offsetE * 1000);
            double CalcN = h - (offsetN * 1000);

            // Calculate location
            // Calculate latitude
            i = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            c = ((NGSM - i) / (NGSM + i));

            // Same fixed-point iteration as in OSTN02ToLatLngAlt. b is the latitude estimate, f
            // its meridional arc, and c the axis ratio that calcM expects.
            b = ((CalcN - NGN) / (NGSM * NGSF) + NGLAT);
            f = calcM(c, b);

            while (Math.Abs(CalcN - NGN - f) >= 0.001)
            {
                b = (((CalcN - NGN) - f) / (NGSM * NGSF)) + b;
                f = calcM(c, b);
            }

            d = NGSM * NGSF * Math.Pow((1 - NGECC * (Math.Pow(Math.Sin(b), 2))), -0.5); // nu radius in the prime vertical
            e = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * (Math.Pow(Math.Sin(b), 2))), -1.5); // rho in the prime vertical

            // a here is the η² term, d/e − 1, used in the latitude series.
            a = d / e - 1.0;

            l = Math.Tan(b) / (2 * e * d);
            m = (Math.Tan(b) / (24 * e * (Math.Pow(d, 3))) * (5.0 + 3 * (Math.Pow(Math.Tan(b), 2)) + a - 9 * (Math.Pow(Math.Tan(b), 2)) * a));
            n = (Math.Tan(b) / (720 * e * (Math.Pow(d, 5))) * (61 + 90 * (Math.Pow(Math.Tan(b), 2)) + 45 * (Math.Pow(Math.Tan(b), 4))));
            o = (1 / Math.Cos(b) / d);
            p = (1 / Math.Cos(b) / (6 * Math.Pow(d, 3)) * ((d / e) + 2 * (Math.Pow(Math.Tan(b), 2))));
            q = (1 / Math.Cos(b) / (120 * Math.Pow(d, 5)) * (5 + 28 * (Math.Pow(Math.Tan(b), 2)) + (24 * (Math.Pow(Math.Tan(b), 4)))));
            r = (1 / Math.Cos(b) / (5040 * Math.Pow(d, 7)) * (61 + 662 * (Math.Pow(Math.Tan(b), 2)) + (1320 * (Math.Pow(Math.Tan(b), 4))) + (720 * (Math.Pow(Math.Tan(b), 6)))));

            j = (b - (l * (Math.Pow((CalcE - NGE), 2))) + m * Math.Pow((CalcE - NGE), 4) - n * Math.Pow((CalcE - NGE), 6));
            dLat = j;
            k = (NGLNG + o * (CalcE - NGE) - p * Math.Pow((CalcE - NGE), 3) + q * Math.Pow((CalcE - NGE), 5) - r * Math.Pow((CalcE - NGE), 7));
            dLng = k;

            dLat = dLat * 180 / Math.PI;
            dLng = dLng * 180 / Math.PI;

            return true;
        }

        /// <summary>
        /// Public forward conversion, dispatching on _iSystem. For an unrecognised mode it returns
        /// false with easting and northing 0 and the height unchanged; only mode 1 can change the
        /// height.
        /// </summary>
        public bool LatLngAltToENZ(double dLat, double dLng, double dAlt, out double dE, out double dN, out double dZ)
        {
            dE = 0;
            dN = 0;
            bool ret = false;
            dZ = dAlt;

            if (this._iSystem == 1) // OSTN02
            {
                ret = LatLngToOSTN02(dLat, dLng, dAlt, out dE, out dN, out dZ);
            }
            else if (this._iSystem == 2) // National Grid
            {
                ret = LatLngToTM(dLat, dLng, out dE, out dN);

                // Mode 2 applies a fixed easting and northing offset after projecting.
                // ENZToLatLngAlt removes it before inverting, so the signs in the two methods must
                // stay mirrored.
                dE = dE + 49.209;
                dN = dN - 23.481;
            }
            else if (this._iSystem == 3) // TM
            {
                ret = LatLngToTM(dLat, dLng, out dE, out dN);
            }
            else if (this._iSystem == 4) // Webmercator
            {
                // Mode 4 is a linear scaling, not a projection: latitude 51.5 gives a northing of
                // 5150000.
                dE = dLng * 100000;
                dN = dLat * 100000;
                ret = true;
            }

            return ret;
        }

        /// <summary>
        /// Meridional arc from NGLAT to latr, the same series as k in the forward methods. n must
        /// be the axis ratio (major − minor)/(major + minor), not an axis length. The inverse
        /// methods compare its result with the northing offset.
        /// </summary>
        private double calcM(double n, double latr)
        {
            double a, b, c, d, e, rho;

            // Despite its name, rho holds the semi-minor axis, which scales the series.
            rho = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            a = (1 + n + 1.25 * (Math.Pow(n, 2)) + 1.25 * (Math.Pow(n, 3))) * (latr - NGLAT);
            b = ((3 * n) + (3 * (n * n)) + (2.625 * (Math.Pow(n, 3)))) * (Math.Sin(latr - NGLAT)) * (Math.Cos(latr + NGLAT));
            c = ((1.875 * (n * n)) + (1.875 * (Math.Pow(n, 3)))) * (Math.Sin(2 * (latr - NGLAT))) * (Math.Cos(2 * (latr + NGLAT)));
            // 1.4583333333333333 is 35/24, matching the fourth term in the forward methods.
            d = (1.4583333333333333 * Math.Pow(n, 3)) * (Math.Sin(3 * (latr - NGLAT))) * (Math.Cos(3 * (latr + NGLAT)));
            e = rho * NGSF * (a - b + c - d);

            return e;
        }

        /// <summary>
        /// Public inverse conversion, dispatching on _iSystem and mirroring LatLngAltToENZ. Unknown
        /// modes return false with latitude and longitude 0 and the height unchanged.
        /// </summary>
        public bool ENZToLatLngAlt(double dE, double dN, double dZ, out double dLat, out double dLng, out double dAlt)
        {
            dLat = 0;
            dLng = 0;
            bool ret = false;
            dAlt = dZ;

            if (this._iSystem == 1) // OSTN02
            {
                ret = OSTN02ToLatLngAlt(dE, dN, dZ, out dLat, out dLng, out dAlt);
            }
            else if (this._iSystem == 2) // National Grid
            {
                // The offsets are removed before inverting, reversing the order used in
                // LatLngAltToENZ.
                dE -= 49.209;
                dN += 23.481;
                ret = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (this._iSystem == 3) // TM
            {
                ret = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (this._iSystem == 4) // Webmercator
            {
                // Dividing by 100000 undoes the mode-4 scaling, apart from floating-point
                // rounding.
                dLng = dE / 100000;
                dLat = dN / 100000;
                ret = true;
            }

            return ret;
        }

        /// <summary>
        /// Must be called before any conversion. It sets the constants and the mode; the correction
        /// file matters only for mode 1. Any mode other than 1–4 returns true without changing
        /// anything.
        /// </summary>
        public bool SetCoordSystem(int iSystem, string sCorrectionFile)
        {
            if (iSystem == 1) // UKSYSTEMOSTN02
            {
                // The constants are assigned before the file checks. A false return therefore
                // leaves them set for mode 1, while _iSystem keeps its earlier value.
                NGSF = 0.9996012717;
                NGLAT = 0.8552113335;
                NGLNG = -0.03490658504;
                NGE = 400000;
                NGN = -100000;
                NGSM = 6378137.0; // Major Axis
                NGECC = 0.0066943800355; // Eccentricity squared
                // Every occurrence of "02" in the path is replaced. A file found under that name
                // is preferred and selects the 2015 layout; otherwise the given path is tried. A
                // null path throws here.
                string loc = sCorrectionFile.Replace("02", "15");
                if (File.Exists(loc))
                {
                    this._sCorrectionFile = loc;
                    this._bOSTN15 = true;
                    this._iSystem = 1;
                    return true;
                }
                else if(File.Exists(sCorrectionFile))
                {
                    this._sCorrectionFile = sCorrectionFile;
                    this._bOSTN15 = false;
                    this._iSystem = 1;
                    return true;
                }

                return false;
            }
            else if (iSystem == 2) // UKSYSTEM National Grid
            {
                // Modes 2 and 3 share the origin and ellipsoid constants and differ only in scale
                // factor and false origin. Neither mode checks the correction file.
                NGSF = 1.000035;
                NGE = 200000.0;	//eastings of false origin
                NGN = 250000.0;	//northings of false origin
                NGLAT = 0.9337511498169663;
                NGLNG = -0.13962634015954636;
                NGSM = 6378137.0; // Major Axis
                NGECC = 0.006694380022903416;	// Eccentricity squared
                this._iSystem = 2;
            }
            else if (iSystem == 3) // UKSYSTEM TM
            {
                NGSF = 0.99982;
                NGE = 600000.0;	//eastings of false origin
                NGN = 750000.0;	//northings of false origin
                NGLAT = 0.9337511498169663;
                NGLNG = -0.13962634015954636;
                NGSM = 6378137.0; // Major Axis
                NGECC = 0.006694380022903416;	// Eccentricity squared
                this._iSystem = 3;
            }
            else if (iSystem == 4) // UKSYSTEM Webmercator
            {
                // Only the mode changes. The constants stay as set by any earlier call, and the
                // mode-4 scaling never reads them.
                this._iSystem = 4;
            }

            return true;
        }
    }
}
