/*
 * Draws vector map overlays onto a bitmap from binary group files, and finds line nodes near a
 * point for snapping. DrawVectorOverlay sets the shared view state (centre, scale, pixel size),
 * loads the whole group file into memory and walks its entries. Type 5 entries name member files,
 * which ExtractFromBAG pulls from a .BAG archive (or copies from beside it) into a temp folder;
 * the area, line or text reader then draws each one, chosen by the suffix of its name. Type 6
 * entries recurse into child group files. m2pix reads the shared view fields, so DrawVectorOverlay
 * must set them before any drawing method runs. SnapVectorOverlay walks the same group structure
 * with a small box around a point and fills _SnappedNodeList, which GetSnappedNodeList hands back.
 */
using System;
using System.IO; 
using pelrito;
using System.Text;
using System.Collections.Generic;
using System.Drawing;

namespace torveZa
{
    /// <summary>
    /// One instance holds the view state and style tables between calls, so drawing and snapping
    /// share the scale set by the most recent DrawVectorOverlay.
    /// </summary>
    public class clsVectorRender
    {
        /// <summary>
        /// One row of K-Style.txt: a base name, a colour, a pen width and a symbol number.
        /// OverlayPen applies it to every line file whose BAG base name matches sOverlay.
        /// </summary>
        private class OverlayStyles
        {
            public string sOverlay;
            public Color cColor;
            public int iwidth;
            public int iSym;
            public OverlayStyles(string s, Color c, int w, int sym)
            {
                sOverlay = s;
                cColor = c;
                iwidth = w;
                iSym = sym;
            }
        }
        /// <summary>
        /// Folder that receives extracted member files and Report.csv. ExtractFromBAG refuses any
        /// target path that does not resolve inside it.
        /// </summary>
        string _sTemp;
        /// <summary>
        /// Styles read from the .COL file beside the group file being drawn. Line entities with
        /// theme 255 index into it by inxMake. DrawVectorOverlay reloads it for each group file.
        /// </summary>
        List<mmDrawingStyle> _myOverlayStyles = new List<mmDrawingStyle>();
        /// <summary>
        /// Filled once by the constructor from K-Style.txt and never cleared.
        /// </summary>
        List<OverlayStyles> _lstStyles = new List<OverlayStyles>();
        /// <summary>
        /// View centre in map units; m2pix places it at the bitmap centre.
        /// </summary>
        dPoint _dCen;
        /// <summary>
        /// Map units per pixel, because m2pix divides map distances by it. SetRedrawStyles and
        /// SnapVectorOverlay also read the value left by the last draw.
        /// </summary>
        double _dScale;
        /// <summary>
        /// Bitmap width and height in pixels, set on each DrawVectorOverlay call.
        /// </summary>
        Point _winPixSize;
        /// <summary>
        /// Level-of-detail flags. SetRedrawStyles recomputes the first three from _dScale; only
        /// SetRoadFillOnly changes _bRoadFillOnly.
        /// </summary>
        bool _bRoadSideOnly;
        bool _bRoadAndBuildOnly;
        bool _bFullLineWork;
        bool _bRoadFillOnly;
        /// <summary>
        /// True when not running on a PC. With it set, area fills of more than 5000 points are
        /// skipped.
        /// </summary>
        bool _bIsMobile;
        /// <summary>
        /// Recomputed on each draw: true off-PC when the bitmap is narrower than 322 pixels. It
        /// doubles the scale thresholds in SetRedrawStyles.
        /// </summary>
        bool _bIs320;
        /// <summary>
        /// Results of the last snap. _iSnappedLineNum stays -1 until some entity snaps.
        /// </summary>
        List<dPoint> _SnappedNodeList = new List<dPoint>();
        int _iSnappedLineNum = -1;
        Point[] pixArray;
        /// <summary>
        /// When true, each group entry in view also gets its extents drawn as a red box with
        /// diagonals.
        /// </summary>
        bool _bAbortRedraw;
        /// <summary>
        /// Set only by top-level draws (bMaster true), from whether the group file name contains
        /// "OS". Child calls inherit it. At coarse scales it hides coloured lines, point symbols
        /// and text.
        /// </summary>
        bool _bOptimiseLargeScaleMaps;
        List<pmpGroup> _LoadedmapGrp = new List<pmpGroup>();
        /// <summary>
        /// When false, text files are drawn only for BAG paths that contain "MasterMap" or
        /// "Mapping".
        /// </summary>
        bool _bAnno = true;
        /// <summary>
        /// On a PC the temp folder sits under the daldarix folder. Elsewhere it is the rooted
        /// \temp\vector and _bIsMobile is set. CreateDirectory does nothing if the folder already
        /// exists.
        /// </summary>
        public clsVectorRender()
        {
            _sTemp = pelritoUtils.GetMyDaldarixFolder() + @"\temp\vector";
            if (!pelritoUtils.isPC()) { _sTemp = @"\temp\vector"; _bIsMobile = true; }
            Directory.CreateDirectory(_sTemp);
             _dCen = new dPoint();
            _winPixSize = new Point();
            pixArray = new Point[10240];
            LoadOverlayStyle();
        }
        /// <summary>
        /// The view centre lands on the bitmap centre, and Y is flipped because pixel rows grow
        /// downward. For example, with a 640x480 bitmap, centre (1000,2000) and scale 2, the point
        /// (1100,1950) gives X = 320 + 50 = 370 and Y = 240 - (-25) = 265. The int casts truncate
        /// toward zero.
        /// </summary>
        Point m2pix(dPoint dPt)
        {
            Point ptReturn = new Point();
            ptReturn.X = _winPixSize.X / 2 + (int)((dPt.dX - _dCen.dX) / _dScale);
            ptReturn.Y = _winPixSize.Y / 2 - (int)((dPt.dY - _dCen.dY) / _dScale);
            return ptReturn;
        }
        /// <summary>
        /// Converts a length rather than a position. Convert.ToInt32 rounds to the nearest integer
        /// and sends halves to the even neighbour, so 2.5 becomes 2 and 3.5 becomes 4.
        /// </summary>
        int m2pix(double d)
        {
            int ptReturn = Convert.ToInt32(d / _dScale);
            return ptReturn;
        }
        /// <summary>
        /// Fixed palette for indices 0 to 14. Any other index, including negatives, falls to the
        /// same gray as 14.
        /// </summary>
        Color Qcolor(int inx)
        {
            switch (inx)
            {
                case 0: return Color.FromArgb(5, 5, 5);
                case 1: return Color.FromArgb(170,170,170);
                case 2: return Color.FromArgb(255 , 0, 0);
                case 3: return Color.FromArgb( 0 , 255, 0);
                case 4: return Color.FromArgb( 0 , 0, 255);
                case 5: return Color.FromArgb( 0 , 255, 255);
                case 6: return Color.FromArgb(255 , 0, 255);
                case 7: return Color.FromArgb( 0 , 128, 0);
                case 8: return Color.FromArgb( 0 , 128, 128);
                case 9: return Color.FromArgb( 0 , 0, 128);
                case 10: return Color.FromArgb(128 , 0, 128);
                case 11: return Color.FromArgb(255 , 255, 0);
                case 12: return Color.FromArgb(32 , 32, 32);
                case 13: return Color.FromArgb( 0 , 128, 255);
                case 14: return Color.FromArgb(128 , 128, 128);
                default: return Color.FromArgb(128,128,128);
            }
        }
        /// <summary>
        /// Each line with at least four comma fields is read as name, colour index, width, symbol.
        /// A colour index below 16 goes through Qcolor, so 15 and negatives give gray; 16 or more
        /// keeps red. For example "Roads,2,3,5" gives red, width 3, symbol 5. A non-numeric field
        /// throws FormatException out of the constructor.
        /// </summary>
        void LoadOverlayStyle()
        {
            string sOS = pelritoUtils.GetMyDaldarixFolder() + @"\K-Style.txt";
            if (!File.Exists(sOS)) { return; }
            StreamReader srK = new StreamReader(sOS);
            while (true)
            {
                string sLine = srK.ReadLine();
                if (sLine == null) {  break; }
                string[] aData = sLine.Split(',');
                if (aData.GetLength(0) > 3) 
                {
                    Color cCol1 = Color.Red;
                    int c =Convert.ToInt32(aData[1]);
                    int width = Convert.ToInt32(aData[2]);
                    int sym = Convert.ToInt32(aData[3]);
                    if (c < 16) { cCol1 = Qcolor(c); }
                    _lstStyles.Add(new OverlayStyles(aData[0], cCol1,width,sym));
                }
            }
            srK.Close();
        }
        /// <summary>
        /// Reads the first record as the extents of the whole group. For type 0 the stream is left
        /// just after that record, so the caller's entry loop starts at the second record. For any
        /// other type the stream is rewound and true is returned, so the caller reads the first
        /// record again as an entry. The strict comparisons treat extents that only touch the
        /// window edge as outside.
        /// </summary>
        bool isGroupInWindow(BinaryReader brGRP, dPoint WinMin, dPoint WinMax)
        {
            // Within a GRP file read the extents of this map, see if it is in view.
            // a mapgroup entry is laid out the same way as a pmpGroup, so just read it in. 
            brGRP.BaseStream.Seek(0, 0);
            pmpGroup mapGrp = new pmpGroup(brGRP);
            if (mapGrp.GRPtype != 0)
            {
                // Potentially there are old style  dxf/gdt.
                brGRP.BaseStream.Seek(0, 0);
                return true;
            }
            if (mapGrp.dptMax.dX > WinMin.dX)
            {
                if (mapGrp.dptMin.dX < WinMax.dX)
                {
                    if (mapGrp.dptMax.dY > WinMin.dY)
                    {
                        if (mapGrp.dptMin.dY < WinMax.dY)
                        {
                            return true;
                        }
                    }
                }
                
            }
            return false;
        }  // bool isGroupInWindow

        /// <summary>
        /// The rectangle takes X from the min corner and Y from the max corner, because m2pix flips
        /// Y. For example, pixel min (100,300) and max (200,150) give a rectangle at (100,150), 100
        /// wide and 150 high, crossed by both diagonals.
        /// </summary>
        void DrawGRPExtents(Graphics g, pmpGroup mapGrp)
        {
            Pen redpen = new Pen(Color.Red);
            Point ptMin = new Point();
            ptMin = m2pix(mapGrp.dptMin);
            Point ptMax = new Point();
            ptMax = m2pix(mapGrp.dptMax);
            Rectangle rExtents = new Rectangle(ptMin.X, ptMax.Y, ptMax.X - ptMin.X, ptMin.Y - ptMax.Y);
            g.DrawRectangle(redpen, rExtents);
            g.DrawLine(redpen, rExtents.Left, rExtents.Bottom, rExtents.Right, rExtents.Top);
            g.DrawLine(redpen, rExtents.Left, rExtents.Top, rExtents.Right, rExtents.Bottom);
        }

        /// <summary>
        /// String ExtractFromBAG(string sBAG, string sPMMFile)
        /// Check to see if file is already extracted - if not extract it
        /// from the BAG file, or copy it from beside the BAG when there is no BAG file.
        /// </summary>
        /// <param name="sBAG"></param>
        /// <param name="sMMfile"></param>
        /// <returns></returns>
        string ExtractFromBAG(string sBAG, string sMMfile)
        {
            // The name joins the BAG base name, "+" and the member name: "Area1.BAG" with
            // "12L.PMM" gives "<temp>\Area1+12L.PMM". OverlayPen later splits on this "+" to
            // recover the BAG base name.
            string sTempFile = _sTemp + @"\" + Path.GetFileNameWithoutExtension(sBAG) + "+" + sMMfile;
            // Returns "" when the member name would resolve outside the temp folder, for example
            // through "..\" parts.
            if (!IsInTempFolder(sTempFile)) { return ""; }
            // An existing copy is returned without looking at the archive again, so later
            // extractions for the same member reuse the first one.
            if (File.Exists(sTempFile)) { return sTempFile; }

            if (File.Exists(sBAG))
            {
                FileStream bagStream;
                // FileShare.ReadWrite lets the archive stay open in other writers while it is
                // read.
                BinaryReader brMap = new BinaryReader(bagStream = new FileStream(sBAG,FileMode.Open, FileAccess.Read, FileShare.ReadWrite));

                bool bFound = false;
                pmpBAG bagMatch = new pmpBAG();
                // Directory records are read in order from the start of the archive until the
                // member name matches exactly, comparing case. A record with an empty filename
                // ends the directory and makes the call return "".
                do
                {
                    pmpBAG bag = new pmpBAG(brMap);
                    if (bag.filename.Length == 0) { brMap.Close(); return ""; }
                    if (bag.filename == sMMfile) 
                    { 
                        bFound = true;
                        bagMatch = bag;
                    }
                    
                }
                while (!bFound);

                // The whole member is copied in one piece: fLen bytes from offset fStart.
                brMap.BaseStream.Seek(bagMatch.fStart, 0);
                byte[] combData = brMap.ReadBytes(bagMatch.fLen);
                FileStream fExtract = new FileStream(sTempFile,FileMode.Create,FileAccess.Write, FileShare.ReadWrite);
                BinaryWriter bwBAG = new BinaryWriter(fExtract);
                bwBAG.Write(combData);
                bwBAG.Close();
                brMap.Close();
            }
            else
            {
                // With no archive present, the member is looked for as a loose file in the
                // archive's folder. File.Copy cannot clash here because the target was checked as
                // absent above.
                string sLooseFile = Path.GetDirectoryName(sBAG) + @"\" + sMMfile;
                if (File.Exists(sLooseFile))
                {
                    File.Copy(sLooseFile, sTempFile);
                }
                else { return ""; }
            }
          
            return sTempFile;
        }

        /// <summary>
        /// Both paths are made absolute and compared without regard to case. The base gets a
        /// trailing separator so that a sibling such as "...\vector2\x" does not match
        /// "...\vector".
        /// </summary>
        private bool IsInTempFolder(string sPath)
        {
            string sBase = Path.GetFullPath(_sTemp).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns true at once when the first node is inside the bitmap, with its edges inclusive.
        /// Otherwise it notes which side the first node lies on for each axis and scans the later
        /// nodes for one that is strictly back inside on that axis. The axes are tracked
        /// separately. With a 640x480 bitmap, nodes (-10,100) and (50,600) give true; nodes
        /// (-10,-10) and (700,-5) give false because Y never comes back into range.
        /// </summary>
        bool isPolylineOnScreen(Point[] pixArray,int iNodes)
        {
            // Current main limitation is you can see lines that pass outside of the window extent.
            // this tests to see if all nodes are outside window.
            bool isX=false;
            bool isY=false;

            bool outLeft = false;
            bool outRight = false;
            bool outUp = false;
            bool outDown = false;
            // Y below 0 is recorded as outDown and above the height as outUp; a later node only
            // has to cross back from that same side.
            if (pixArray[0].X < 0) { outLeft = true; }
                else if  (pixArray[0].X > _winPixSize.X) { outRight = true; }
                    else { isX = true; }
            if (pixArray[0].Y < 0) { outDown = true; }
                else if (pixArray[0].Y > _winPixSize.Y) { outUp = true; }
                    else { isY =true; }

            if (isX && isY) { return true; }
            for (int i = 1; i < iNodes; i++)
            {
                if (!isX)
                {
                    if (outLeft)
                    {
                        if (pixArray[i].X > 0) { isX = true; }
                    }
                    if (outRight)
                    {
                        if (pixArray[i].X < _winPixSize.X) { isX = true; }
                    }
                }
                if (!isY)
                {
                    if (outDown)
                    {
                        if (pixArray[i].Y > 0) { isY = true; }
                    }
                    if (outUp)
                    {
                        if (pixArray[i].Y < _winPixSize.Y) { isY = true; }
                    }
                }
                if (isX && isY) { return true; }
            }
            // so no plots of the line were in the display area
            return false; 
        }
        /// <summary>
        /// Same test as isPolylineOnScreen, but against a caller-given pixel box instead of the
        /// bitmap bounds.
        /// </summary>
        bool isPolylineInWindow(Point[] pixArray, int iNodes,Point pixWinMin,Point pixWinMax)
        {
            // Current main limitation is you can see lines that pass outside of the window extent.
            // this tests to see if all nodes are outside window.
            bool isX = false;
            bool isY = false;

            bool outLeft = false;
            bool outRight = false;
            bool outUp = false;
            bool outDown = false;
            if (pixArray[0].X < pixWinMin.X) { outLeft = true; }
            else if (pixArray[0].X > pixWinMax.X) { outRight = true; }
            else { isX = true; }
            if (pixArray[0].Y < pixWinMin.Y ) { outDown = true; }
            else if (pixArray[0].Y > pixWinMax.Y) { outUp = true; }
            else { isY = true; }

            if (isX && isY) { return true; }
            for (int i = 1; i < iNodes; i++)
            {
                if (!isX)
                {
                    if (outLeft)
                    {
                        if (pixArray[i].X > pixWinMin.X ) { isX = true; }
                    }
                    if (outRight)
                    {
                        if (pixArray[i].X < pixWinMax.X) { isX = true; }
                    }
                }
                if (!isY)
                {
                    if (outDown)
                    {
                        if (pixArray[i].Y > pixWinMin.Y ) { isY = true; }
                    }
                    if (outUp)
                    {
                        if (pixArray[i].Y < pixWinMax.Y ) { isY = true; }
                    }
                }
                if (isX && isY) { return true; }
            }
            // so no plots of the line were in the display area
            return false;
        }
        /// <summary>
        /// Sets the brush colour from the feature code, with inxMake deciding for codes 7, 11 and
        /// 15, inxMake 1 for code 21, and theme 6 for code 10. Codes 254 and 255 only set the
        /// suppress flag and leave the colour as the empty default. The flag is only ever set true
        /// here, so the caller has to start it false.
        /// </summary>
        void ApplyOSstyleBrush(mmEntityHeader mmHead,ref SolidBrush svBrush, ref bool bSurplessPoly)
        {
            Color cCol = new Color();
            // Pale cream, the shared fill for most feature codes below.
            Color cCreamRed = Color.FromArgb(255, 255, 204);
            Color cPurpleBlue = Color.DarkRed;
           switch (mmHead.inxFeatureCode )
           {
                case 0: // 0-Path
                    // high level casing. Don't draw  fill.
                    cCol = cCreamRed;
                    break;
                case 1: // 1-Track
                    cCol = cCreamRed;
                    break;
                case 2: // 2 - Byway
                    cCol = cCreamRed;
                    break;
                case 3: // 3 - Road_Quality_Better than Unclassified
                    cCol = cCreamRed;
                    break;
                case 4: // 4 - Unclassified
                    cCol = Color.FromArgb(255,204,153);
                    break;
                case 5: // 5 Motorway Junctions
                    cCol = Color.FromArgb(255,255,204);
                    // The later assignment wins, so code 5 fills purple.
                    cCol = Color.Purple;
                    break;
                case 6: // 6 - RESTRICTION AREA
                    cCol = cCreamRed;
                    break;
                case 7: // 7 - A Road
                    // Makes 0, 1 and 2 each have their own colour; any other make falls back to
                    // pale cream.
                    if (mmHead.inxMake == 0)
                    {
                        cCol = Color.FromArgb(153, 153, 153);
                    }
                    else if (mmHead.inxMake == 1)
                    {
                        cCol = Color.FromArgb(255, 255, 204);
                    }
                    else if (mmHead.inxMake == 2)
                    {
                        cCol = Color.FromArgb(153, 204, 153);
                    }
                    else { cCol = Color.FromArgb(255, 255, 204); }
                    break;
                case 8: // 8 - Secondary Road
                    cCol = Color.FromArgb(204, 204, 204);
                    break;
                case 9: // 9 - Building
                    cCol = Color.FromArgb(153, 255,255);
                    break;
                case 10: // 10 - Urban Area
                    cCol = cPurpleBlue;
                    // Urban areas are dark red unless the theme is 6, which gives light gray.
                    if (mmHead.inxTheme == 6) { cCol = Color.FromArgb(204, 204, 204); }
                    break;
                case 11: // 11 - Rail
                    if (mmHead.inxMake == 0)
                    {
                        cCol = Color.FromArgb(153, 153, 153);
                    }
                    else if (mmHead.inxMake == 1)
                    {
                        cCol = Color.FromArgb(255, 255, 204);
                    }
                    else if (mmHead.inxMake == 2)
                    {
                        cCol = Color.FromArgb(153, 204, 153);
                    }
                    else { cCol = Color.FromArgb(255, 255, 204); }
                    break;
                case 12: // 12 - Ferry
                    cCol = Color.FromArgb(204,255,204);
                    break;
                case 13: // 13 - Vegetation
                    cCol = cCreamRed;
                    break;
                case 14: // 14 - Water Feature
                    cCol = cCreamRed;
                    break;
                case 15: // 15 - Tunnel
                    if (mmHead.inxMake == 0)
                    {
                        cCol = Color.FromArgb(153, 153, 153);
                    }
                    else if (mmHead.inxMake == 1)
                    {
                        cCol = Color.FromArgb(255, 255, 204);
                    }
                    else { cCol = Color.FromArgb(255, 255, 204); }
                    break;
                case 16: // 16 -  Multiple Casing
                    cCol = cCreamRed;
                    cCol = Color.Purple;
                    // Only this last assignment has effect, so multiple casing fills gray.
                    cCol = Color.FromArgb(153, 153, 153);
                    break;
                case 17: // 17 - Vegetation Area(Coniferous)
                    cCol = cCreamRed;
                    break;
                case 18: // 18 - Vegetation Area(non Coniferous)
                    cCol = cCreamRed;
                    break;
                case 19: // 19 - Vegetation Area(Marsh Reed Bed)
                    cCol = cCreamRed;
                    break;
                case 20: // 20 - Vegetation Area(Orchard)
                    cCol = cCreamRed;
                    break;
                case 21: // 21 - Road Centre Line
                    if (mmHead.inxMake == 1) { cCol = Color.FromArgb(153, 204, 255); } else { cCol = Color.FromArgb(153, 153, 153); }
                    break;
                case 255:       // 255 - Casing Poly fill - don't draw
                    bSurplessPoly = true;
                    break;
                // Following are not brush styles but to control some anamolies:
                case 254: // Road Junction - Don't Normally Draw - alt to motorway junction 
                        // but this can be bold blue dot in some circumstances.
                        bSurplessPoly = true;
                        break;
                // Any code not listed, including 22 to 253, fills dark red.
                default:
                        cCol = cPurpleBlue;
                        break;
           }
           // Runs even when suppression was flagged, which leaves the brush with the empty colour.
           svBrush.Color = cCol; 
        }
        /// <summary>
        /// Reads the whole area file into memory and walks entity headers until type 99. For each
        /// type 4 area, the area header gives bounds and a polygon count. Each polygon has an Int16
        /// count of segment index records, and each record names a line file number and an offset.
        /// The vertices of each referenced line are read from the extracted "&lt;FileNum&gt;L.PMM"
        /// and appended to one point array, then the array is filled and outlined. Any exception,
        /// including from a truncated file, silently ends drawing of this file.
        /// </summary>
        void DrawIndividualMasterMapAreaFile(Graphics g, string sBAG,string sMMfile, dPoint winMin, dPoint winMax)
        {
            try
            {
                Pen myPen = new Pen(Color.Gray, 1);
                SolidBrush myBrush = new SolidBrush(Color.PaleGreen);

                // read it forwards to read the header ok. 
                FileStream fileStr = new FileStream(sMMfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
                BinaryReader br = new BinaryReader(fileStr);
                byte[] comdata = null;
                long filelength = (new FileInfo(sMMfile)).Length;
                comdata = br.ReadBytes((int)filelength);
                br.Close();

                Stream stream = new MemoryStream(comdata);
                BinaryReader brMap = new BinaryReader(stream);
                mmFileHeader mmFileHead = new mmFileHeader(brMap);
                do
                {
                    mmEntityHeader mmEntHead = new mmEntityHeader(brMap);
                    // Type 99 marks the end of the entities.
                    if (mmEntHead.mmEntityType == 99) { break; }



                    // Type 4 is area
                    if (mmEntHead.mmEntityType == 4)
                    {
                        Point[] ptArray = null;
                        int iPoints = 0;
                        Point prevPoint = new Point();
                        bool bSuppressArea = false;
                        bool bSuppressLine = false;
                        bool bSuppressFill = false;
                        // areaheader - just 28 bytes - so shouldn't post a problem.
                        mmAreaHeader mmAreaHead = new mmAreaHeader(brMap);
                       

                        // Styling comes first; codes 254 and 255 may already suppress the area
                        // here.
                        ApplyOSstyleBrush(mmEntHead, ref myBrush,ref bSuppressArea);

                        // Bounding-box rejection. Strict comparisons keep an area whose edge just
                        // touches the window.
                        if (mmAreaHead.entMax.dX < winMin.dX)
                        {
                            bSuppressArea = true;
                        }
                        if (mmAreaHead.entMin.dX > winMax.dX)
                        {
                            bSuppressArea = true;
                        }
                        if (mmAreaHead.entMax.dY < winMin.dY)
                        {
                            bSuppressArea = true;
                        }
                        if (mmAreaHead.entMin.dY > winMax.dY)
                        {
                            bSuppressArea = true;
                        }

                        // Road-side mode keeps only theme 4, and road-and-building mode keeps
                        // themes 3 and 4.
                        if (_bRoadSideOnly)
                        {
                            if (mmEntHead.inxTheme != 4) { bSuppressArea = true; }
                        }
                        if (_bRoadAndBuildOnly)
                        {
                            if (mmEntHead.inxTheme != 4)
                            {
                                if (mmEntHead.inxTheme != 3) { bSuppressArea = true; }
                            }
                        }

                        // Road-fill-only keeps the outlines of other themes but drops their fill.
                        if (_bRoadFillOnly)
                        {
                            if (mmEntHead.inxTheme != 4)
                            {
                                if (mmEntHead.inxTheme != 3) { bSuppressFill = true; }
                            }
                        }

                        // At full-line-work zoom the area outline is turned off, because the line
                        // file draws those edges itself.
                        if (_bFullLineWork)
                        {
                            bSuppressLine = true;
                        }
                      
                        // Run through the polygon points count.
                        for (int iCasingCount = 0; iCasingCount < mmAreaHead.PolygonCnt; iCasingCount++)
                        {
                            // 2 byte count of casing lines
                            short ReadInt16 = brMap.ReadInt16();
                            // Each segment index record is read even when the area is suppressed,
                            // which keeps brMap aligned for the next entity.
                            for (int j = 0; j < ReadInt16; j++)
                            {
                                // Draw it.
                                mmAreaSegmentInx mmAreaSeg = new mmAreaSegmentInx(brMap);
                                if (!bSuppressArea)
                                {
                                    // Extract .PMM file from .BAG
                                    string sToExtract = mmAreaSeg.FileNum.ToString() + "L.PMM";
                                    string sExtFile = ExtractFromBAG(sBAG, sToExtract);
                                    // If a referenced line file cannot be got, the whole area is
                                    // suppressed. The remaining index records are still read.
                                    if (sExtFile.Length > 0)
                                    {
                                        // Now the extracted file is a .PMM
                                        FileStream fileStr2 = new FileStream(sExtFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
                                        BinaryReader br2 = new BinaryReader(fileStr2);
                                        br2.BaseStream.Seek(mmAreaSeg.fpos, 0);
                                        // Each referenced line is read at its own offset, and only
                                        // line (2) or nested area (5) entities supply vertices.
                                        mmEntityHeader mmLineHead = new mmEntityHeader(br2);
                                        // mmEntity Type == 2 for line and 5 for nested area.
                                        if (mmLineHead.mmEntityType == 2 || mmLineHead.mmEntityType == 5)
                                        {
                                            // The layout is an Int16 vertex count, an absolute
                                            // start point, then count-1 Int16 deltas in hundredths
                                            // of a map unit. For example, start (1000.00, 2000.00)
                                            // with deltas (150, -25) gives (1001.50, 1999.75).
                                            short sVerWord = br2.ReadInt16();
                                            dPoint wstPt = new dPoint(br2);
                                            // The first segment allocates exactly its vertex
                                            // count. Later segments grow the array to leave one
                                            // spare slot past their vertices, and a later ring
                                            // puts its closing point in that slot.
                                            if (iPoints == 0) 
                                            {
                                                ptArray = new Point[sVerWord];;
                                            }
                                            else { Array.Resize(ref ptArray, iPoints + sVerWord + 1); }
                                            ptArray[iPoints] = new Point();
                                            ptArray[iPoints] = m2pix(wstPt);
                                            for (short i = 1; i < sVerWord; i++)
                                            {
                                                double dX = br2.ReadInt16();
                                                double dY = br2.ReadInt16();
                                                wstPt.dX += dX / 100;
                                                wstPt.dY += dY / 100;
                                                // Draw on it
                                                ptArray[iPoints + i] = new Point();
                                                ptArray[iPoints + i] = m2pix(wstPt);
                                            }
                                            // iPoints counts the vertices filled so far across all
                                            // the segments of this area.
                                            iPoints += sVerWord;
                                        }
                                        br2.Close();
                                    }
                                    else { bSuppressArea = true; }
                                }
                            }   // each mmEntityCinx

                            // After each ring: the first ring stores its last point, and each
                            // later ring appends that point to join back to it. The joining edges
                            // would show, so outlining is turned off once there is more than one
                            // ring.
                            if (!bSuppressArea)
                            {
                                if (iCasingCount == 0)
                                {
                                    // Needs the first ring to have added at least one vertex.
                                    // Otherwise this throws, and the outer catch ends the whole
                                    // file.
                                    prevPoint = ptArray[iPoints - 1];
                                }
                                else
                                {
                                    ptArray[iPoints] = prevPoint;
                                    iPoints++;
                                    bSuppressLine = true;
                                }
                            }
                        }
                        
                        // On mobile, or in road-fill-only mode, areas of more than 5000 points are
                        // outlined but not filled.
                        if (_bIsMobile || _bRoadFillOnly)
                        {
                            if (iPoints > 5000) { bSuppressFill = true; }
                        }
                        // FillPolygon and DrawLines take the whole array, so every slot in it
                        // becomes part of the shape.
                        if ((ptArray != null)&&(iPoints>1))
                        {
                            if (!bSuppressFill) { g.FillPolygon(myBrush, ptArray); }
                            if (!bSuppressLine) { g.DrawLines(myPen, ptArray); }
                        }
                        // Cleared so the next area starts from a fresh allocation at iPoints 0.
                        ptArray = null;
                    }       // if entity type is area

                }
                while (true);
                brMap.Close();
                stream.Close();
                stream.Dispose();
            }
            catch
            {
                // dodgy extraction or even the actual file only got transferred partially before stopping.
            }
        }
        /// <summary>
        /// Embedded colour 1 gives a thin gray pen. Every other value goes through Qcolor at width
        /// 2, so values 15 and above come out gray.
        /// </summary>
        void AdjustPen(byte iEmbeddedColor, ref Pen myPen)
        {
            if (iEmbeddedColor == 1)      // 1 - its' a bit confusing the embedded color should be 0..15 not 1..4.
            {
                myPen.Color = Color.Gray;
                myPen.Width = 1;
                return;
            }
            // entity type 5 2 byte embedded embedded color, 
            myPen.Color = Qcolor(iEmbeddedColor);
            myPen.Width = 2;
        }

        /// <summary>
        /// Strips the extracted file name back to the BAG base name before the first "+". For
        /// example "&lt;temp&gt;\Roads+12L.PMM" gives "Roads". Every K-Style row with that name is
        /// applied in turn, so the last matching row wins. A "+" in the first position is not
        /// treated as a separator.
        /// </summary>
        void OverlayPen(ref Pen svPen, ref int iSym, string sMMFile)
        {
            string sBase = Path.GetFileNameWithoutExtension(sMMFile);
            int inx1 = sBase.IndexOf("+");
            if (inx1 > 0) { sBase = sBase.Substring(0, inx1); }

            foreach (OverlayStyles os in _lstStyles)
            {
                if (sBase == os.sOverlay) { svPen.Color =os.cColor; svPen.Width = os.iwidth; iSym = os.iSym; }
            }
        }
        /// <summary>
        /// Halves the offsets in place. Integer division truncates toward zero, so (-12,-24)
        /// becomes (-6,-12) and -5 becomes -2.
        /// </summary>
        void ScalePointarray(Point[] ptArray)
        {
            for (int i = 0; i <= ptArray.Length - 1; i++)
            {
                ptArray[i].X /= 2;
                ptArray[i].Y /= 2;
            }
        }

        /// <summary>
        /// Moves shape offsets to the anchor point, changing the array in place.
        /// </summary>
        void ptArrayMove(Point[] ptArray, Point pOrigin)
        {
            for (int i = 0; i <= ptArray.GetLength(0) - 1; i++)
            {
                ptArray[i].X = pOrigin.X + ptArray[i].X;
                ptArray[i].Y = pOrigin.Y + ptArray[i].Y;
            }
        }

        /// <summary>
        /// Appends one line to Report.csv in the temp folder. The file is opened in append mode, so
        /// it keeps growing across redraws until it is deleted.
        /// </summary>
        void AddToReport(string sLine)
        {
            // could be a huge number of symbols so reopen and close file each time.  A stream optimisation using open - close could remedy this but keep simple for now, 
            string sBase = _sTemp + @"\Report.csv";
            StreamWriter sr = new System.IO.StreamWriter(sBase, true);
            sr.WriteLine(sLine);
            sr.Close();
        }

        /// <summary>
        /// Shapes are defined as pixel offsets around (0,0) and moved to p. bInPane2 is a local set
        /// to false, so symbols draw at full size. Symbol numbers outside 1 to 7 draw nothing.
        /// </summary>
        void DrawVectorSymbol(Graphics gBuffer, Point p, int iSymbolNum, Color c)
        {
            // iSymbol given from .col text file or built in as default.
            // iSymbolNum  is 1-Road directional arrow, 2-square, 3-dot, 4-outlined dot, 5-diamond, 6-triangle, 7-short dash.

            // Adapt from pen to brush for fillpolygon
            bool bInPane2 = false;
            if (iSymbolNum == 1)
            {
                // Arrow with its tip at the anchor, reaching 30 pixels above it, filled with the
                // given colour.
                Point[] arrPt1 = new Point[7];
                arrPt1[0] = new Point(-12, -24);
                arrPt1[1] = new Point(0, 0);
                arrPt1[2] = new Point(12, -24);
                arrPt1[3] = new Point(8, -28);
                arrPt1[4] = new Point(0, -30);
                arrPt1[5] = new Point(-8, -28);
                arrPt1[6] = new Point(-12, -24);

                Point[] arrPt = arrPt1;
                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);
                gBuffer.FillPolygon(new SolidBrush(c), arrPt);

                // Black outline of the arrow that also traces the inner notch at y -18 to -20.
                Point[] arrPt2 = new Point[11];
                arrPt2[0] = new Point(-12, -24);
                arrPt2[1] = new Point(0, 0);
                arrPt2[2] = new Point(12, -24);
                arrPt2[3] = new Point(8, -20);
                arrPt2[4] = new Point(0, -18);
                arrPt2[5] = new Point(-8, -20);
                arrPt2[6] = new Point(-12, -24);
                arrPt2[7] = new Point(-8, -28);
                arrPt2[8] = new Point(0, -30);
                arrPt2[9] = new Point(8, -28);
                arrPt2[10] = new Point(12, -24);

                arrPt = arrPt2;
                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);
                gBuffer.DrawLines(new Pen(Color.Black, 1), arrPt);
                return;
            }

            if (iSymbolNum == 2)
            {
                // Filled 24x24 square centred on the anchor.
                Point[] arrPt1 = new Point[5];
                arrPt1[0] = new Point(-12, -12);
                arrPt1[1] = new Point(12, -12);
                arrPt1[2] = new Point(12, 12);
                arrPt1[3] = new Point(-12, 12);
                arrPt1[4] = new Point(-12, -12);

                Point[] arrPt = arrPt1;
                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);
                gBuffer.FillPolygon(new SolidBrush(c), arrPt);
                return;
            }
            // Filled dot of radius 3, a 6x6 circle.
            if (iSymbolNum == 3)
            {
                int inxDotRad = 3;
                if (bInPane2) { inxDotRad = 2; }
                gBuffer.FillEllipse(new SolidBrush(c), p.X - inxDotRad, p.Y - inxDotRad, inxDotRad * 2, inxDotRad * 2);
                return;
            }

            // Radius-5 dot with a one-pixel black rim.
            if (iSymbolNum == 4)
            {
                int inx = 5;
                if (bInPane2) { inx = 3; }
                gBuffer.FillEllipse(new SolidBrush(c), p.X - inx, p.Y - inx, inx * 2, inx * 2);
                gBuffer.DrawEllipse(new Pen(Color.Black,1), p.X - inx, p.Y - inx, inx * 2, inx * 2);
                return;
            }
            // Filled diamond 16 pixels wide and 24 high.
            if (iSymbolNum == 5)
            {
                Point[] arrPt1 = new Point[5];
                arrPt1[0] = new Point(-8, 0);
                arrPt1[1] = new Point(0, -12);
                arrPt1[2] = new Point(8, 0);
                arrPt1[3] = new Point(0, 12);
                arrPt1[4] = new Point(-8, 0);

                Point[] arrPt = arrPt1;
                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);
                gBuffer.FillPolygon(new SolidBrush(c), arrPt);
                return;
            }
            // Filled triangle pointing up, 16 pixels across.
            if (iSymbolNum == 6)
            {
               Point[] arrPt1 = new Point[3];
                arrPt1[0] = new Point(0,-8);
                arrPt1[1] = new Point(8, 8);
                arrPt1[2] = new Point(-8, 8);

                Point[] arrPt = arrPt1;

                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);
               
                gBuffer.FillPolygon(new SolidBrush(c), arrPt);
                return;
            }

            // Short 8-pixel horizontal dash, always drawn black whatever c is.
            if (iSymbolNum == 7)
            {
                Point[] arrPt1 = new Point[2];
                arrPt1[0] = new Point(-4, 0);
                arrPt1[1] = new Point(4, 0);

                Point[] arrPt = arrPt1;

                if (bInPane2) { ScalePointarray((arrPt)); }
                ptArrayMove(arrPt, p);

                gBuffer.DrawLines(new Pen(Color.Black, 1), arrPt);
                return;
            }
        }
        /// <summary>
        /// True when any RGB channel is non-zero. Alpha is ignored, so only pure black counts as
        /// not coloured.
        /// </summary>
        bool isColoured(Color c)
        {
            if (c.R > 0) return true;
            if (c.G > 0) return true;
            if (c.B > 0) return true;
            return false;
        }

        /// <summary>
        /// Reads the whole line file into memory and walks entities until type 99. Each type 2 line
        /// is decoded into pixel points, skipped for feature codes 254, 255 and 6 or when off
        /// screen, then styled from the .COL table when its theme is 255. Lines with several
        /// vertices are drawn as polylines. Single vertices become point symbols and are also
        /// logged to Report.csv. Type 5 bodies are skipped by seeking past them. Exceptions
        /// silently end this file.
        /// </summary>
        void DrawIndividualMasterMapLineFile(Graphics g, string sMMfile, dPoint winMin, dPoint winMax,bool bRealOS)
        {
            // mmEntityType == 2 - Line or a segment of line getting read - so will be plotting segment by segment.
            // mmEntityType == 5 - Multi-coloured line, a line which was cut and joined to form areas in L-area.
            //                     these are composed of 2 line strips combined with shared nodes, called casings. Draw a line around edge of casings.
            // readInt16 plottable entity segment[4] -  diag[2] oldFeatureCode[2] Newfeaturecode[2] embeddedcolor[1]        
            try
            {

                // Files from MasterMap or Mapping BAG paths are drawn only at full-line-work zoom.
                if (bRealOS)
                {
                    // only ever show painted lines for these - in particular motorway junction symbol breaks the global rule.
                    if (!_bFullLineWork) { return; }
                }




                Pen myPen = new Pen(Color.Gray, 1);

                // The default point symbol is 4, the outlined dot, unless a K-Style row sets
                // another.
                int  iSym=4;
                
                // do it 1 at a time.
                OverlayPen(ref myPen,ref iSym, sMMfile);
                // read it forwards to read the header ok. 
                FileStream fileStr = new FileStream(sMMfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
                BinaryReader br = new BinaryReader(fileStr);
                byte[] comdata = null;
                long filelength = (new FileInfo(sMMfile)).Length;
                comdata = br.ReadBytes((int)filelength);
                br.Close();

                Stream stream = new MemoryStream(comdata);
                BinaryReader brMap = new BinaryReader(stream);
                mmFileHeader mmFileHead = new mmFileHeader(brMap);
                do
                {
                    mmEntityHeader mmEntHead =new mmEntityHeader(brMap);
                    if (mmEntHead.mmEntityType == 99) { break; }

                    switch (mmEntHead.mmEntityType)
                    {
                        // Type 2 is line
                        case 2:
                            {
                                bool bSuppress = false;
                                // Same encoding as the area reader: count, absolute start, then
                                // Int16 deltas in hundredths.
                                short sVw = brMap.ReadInt16();
                                dPoint wstPt = new dPoint(brMap);

                                // A copy of the start point, kept because wstPt is advanced
                                // through the deltas; Report.csv uses it.
                                dPoint wstPt2 = new dPoint(wstPt.dX,wstPt.dY);
                                Point[] ptArray = new Point[sVw];
                                ptArray[0] = m2pix(wstPt);

                                for (short i = 1; i < sVw; i++)
                                {
                                    double gX = brMap.ReadInt16();
                                    double gY = brMap.ReadInt16();
                                    wstPt.dX += gX / 100;
                                    wstPt.dY += gY / 100;

                                    // Draw on it
                                    ptArray[i] = m2pix(wstPt);
                                }

                                if (mmEntHead.inxFeatureCode == 254) { bSuppress = true; } // road junction - alt to motorway junction but this can be bold blue dot.
                                if (mmEntHead.inxFeatureCode == 255) { bSuppress = true; }  // temporarily remove the surpless poly codes.
                                if (mmEntHead.inxFeatureCode == 6) { bSuppress = true; } // area restriction - this is same as mulitcasing

                                // The vertices are already read, so continue moves straight to the
                                // next entity header with the stream still aligned.
                                if (bSuppress) { continue; ; }


                                if (!isPolylineOnScreen(ptArray, sVw)) { continue; }

                                {
                                    int inx = -1;
                                    // Builds a style index from inxMake by removing the 32 and 16
                                    // values and turning a 1-based number into a 0-based one. For
                                    // example 49 gives 17, then 1, then 0 (the first .COL row),
                                    // and 5 gives 4. Both 0 and 1 give 0.
                                    if (mmEntHead.inxTheme == 255)
                                    {
                                        if (_myOverlayStyles.Count > 0)
                                        {
                                            inx = (int)mmEntHead.inxMake;

                                            if (inx >= 32) { inx = inx - 32; }
                                            if (inx >= 16) { inx = inx - 16; }
                                            if (inx > 0) { inx = inx - 1; }
                                        }
                                    }

                                    if (sVw > 1)
                                    {
                                        // An index outside the table leaves the pen as it was.
                                        if ((inx >= 0) && (inx < _myOverlayStyles.Count))
                                        {
                                            // Forced fill paints the polygon at alpha 100 and
                                            // outlines it in black. For example RGB (255,0,0)
                                            // gives ARGB 0x64FF0000, which still fits in an int.
                                            if (_myOverlayStyles[inx].bForceFill)
                                            {
                                                Color cCol = _myOverlayStyles[inx].cColor;
                                                uint ARGB = ((uint)100 * 256 * 256 * 256) + (uint)cCol.R * 256 * 256 + (uint)cCol.G * 256 + (uint)cCol.B;
                                                g.FillPolygon(new SolidBrush(Color.FromArgb((int)ARGB)), ptArray);
                                                myPen.Color = Color.Black;
                                            }
                                            else
                                            {
                                                myPen.Color = _myOverlayStyles[inx].cColor;
                                            }
                                            // Case 1:  because the .mr40 map is zoomed to such a small size. Only draw osgb map at 1:25000
                                            if ((_bOptimiseLargeScaleMaps) && (_dScale > 1))
                                            {
                                                if (isColoured(myPen.Color)) { bSuppress = true; }
                                               
                                            }

                                            // Line style 1 is width 1; 2 is width 3; 3 is width 3
                                            // with radius-5 dots at both ends. Any other style
                                            // keeps the current width. The end dots are drawn
                                            // before the suppression check, so they show even when
                                            // the line is then skipped.
                                            if (_myOverlayStyles[inx].iLineStyle == 1)
                                            {
                                                myPen.Width = 1;
                                            }
                                            else if (_myOverlayStyles[inx].iLineStyle == 2)
                                            {
                                                myPen.Width = 3;
                                            }
                                            else if (_myOverlayStyles[inx].iLineStyle == 3)
                                            {
                                                int rad = 5;
                                                g.FillEllipse(new SolidBrush(myPen.Color), ptArray[0].X - rad, ptArray[0].Y - rad, rad * 2, rad * 2);
                                                g.FillEllipse(new SolidBrush(myPen.Color), ptArray[sVw - 1].X - rad, ptArray[sVw - 1].Y - rad, rad * 2, rad * 2);
                                                myPen.Width = 3; 
                                            }
                                        }
                                        // Case 1:  because the .mr40 map is zoomed to such a small size. 
                                        if (bSuppress) { continue; ; }

                                        g.DrawLines(myPen, ptArray);

                                    }
                                    else if (sVw == 1)
                                    {
                                        bool bSuppressSymbol = false;
                                        // In large-scale-map mode, single points are hidden at
                                        // scales above 0.5.
                                        if (_bOptimiseLargeScaleMaps && _dScale > 0.5) { bSuppressSymbol = true; }

                                        if (bSuppressSymbol) { continue; }

                                        // A matching style can change both the colour and the
                                        // symbol of a point.
                                        if ((inx >= 0) && (inx < _myOverlayStyles.Count))
                                        {
                                            myPen.Color = _myOverlayStyles[inx].cColor;
                                            iSym = _myOverlayStyles[inx].iSym;
                                        }

                                        // Each drawn point is logged as "x,y" with three decimals,
                                        // for example "1001.500,1999.750".
                                        AddToReport(wstPt2.dX.ToString("0.000") + "," + wstPt2.dY.ToString("0.000"));
                                        DrawVectorSymbol(g, ptArray[0], iSym, myPen.Color);
                                    }
                                }
                            }
                            break;

                        // Type 5 is bound-area which has atleast 1 border definition. 
                        case 5:
                            {
                                // we are not interested in area fill for now, 
                                // we are just plotting the line surrounding the area that has been clipped in this boundry-area.
                                // 2 byte num of segments in boundary area, then move forward past them
                                short ReadInt16 = brMap.ReadInt16();
                                // Skips the body from the current position: 16 + 4 * (count - 1)
                                // bytes, so a count of 3 skips 24 bytes.
                                long newpos = 16 + 4 * (ReadInt16 - 1);
                                brMap.BaseStream.Seek(newpos, SeekOrigin.Current);
                                break;
                            }
                    }
                }
                while (true);
                brMap.Close();
                stream.Close();
                stream.Dispose();
                
            }
            catch
            {
                // dodgy extraction or even the actual file only got transferred partially before stopping.
            }
        }

        /// <summary>
        /// Heights above 3 pixels draw Tahoma at pixHgt in the Graphics' default unit. Smaller text
        /// becomes a short black dash, which ignores c.
        /// </summary>
        void DrawMapAnnotationText(Graphics g, string sText, Color c, int x, int y, int pixHgt)
        {
            if (pixHgt > 3)
            {
                g.DrawString(sText, new Font("Tahoma", pixHgt, FontStyle.Regular),
                      new SolidBrush(c), (float)x, (float)y);
            }
            else
            {
                DrawVectorSymbol(g, new Point(x, y), 7, c); ;
            }
        }

        /// <summary>
        /// LOGFONT takes escapement in tenths of a degree, so 45 degrees becomes 450, and
        /// orientation is given the same value.
        /// </summary>
        private Font CreateRotatedFont(Graphics g, string fontname, int angleInDegrees)
        {
            // http://www.pinvoke.net/default.aspx/gdi32.createfontindirect
            LOGFONT logf = new LOGFONT();

            logf.Height = 10;
            logf.Escapement = angleInDegrees * 10;
            logf.Orientation = logf.Escapement;
            logf.FaceName = fontname;

            return Font.FromLogFont(logf);
        }
        void DrawMapAngledAnnotationTextWIN32(Graphics g, string sText, Color c, int x, int y, int pixHgt, double dRot)
        {
        }
        /// <summary>
        /// Reads straight from the file stream, not a memory copy. Each type 3 text entity has a
        /// text header followed by its ASCII characters, and ilen counts both. In large-scale-map
        /// mode, or for MasterMap/Mapping files, nothing is drawn at scales above 1. The finally
        /// block closes the file even after an exception.
        /// </summary>
        void DrawIndividualMasterMapTextFile(Graphics g, string sMMfile, dPoint winMin, dPoint winMax,bool bRealOS )
        {
            // mmEntityType == 3 - Text - 20 byte header with text. 
            FileStream fileStr = null;
            try
            {
                if (_bOptimiseLargeScaleMaps || bRealOS)
                {
                    if (_dScale > 1) { return;}
                }
                // read it forwards to read the header ok. 
                fileStr = new FileStream(sMMfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
                BinaryReader br = new BinaryReader(fileStr);
                mmFileHeader mmFileHead = new mmFileHeader(br);
                do
                {
                    mmEntityHeader mmHead = new mmEntityHeader(br);
                    if (mmHead.mmEntityType == 99) { break; }
    
                    switch (mmHead.mmEntityType)
                    {
                        case 3:
                            {
                                mmTextHeader mmTheader = new mmTextHeader(br);
                                byte[] byteArray = null;
                                // ilen includes the 20-byte header, so ilen 32 leaves 12
                                // characters.
                                byteArray = br.ReadBytes(mmHead.ilen-20);
                                string sText = System.Text.Encoding.ASCII.GetString(byteArray, 0, mmHead.ilen-20);

                                // Draw on it
                                
                                Point pText = new Point();
                                pText = m2pix(mmTheader.cPT);
                                // The height is stored in tenths of a map unit. For example iHgt
                                // 25 gives 2.5, which at scale 0.5 is 5 pixels.
                                double dHgt = Convert.ToDouble(mmTheader.iHgt) / 10.0f;
                                int pixHgt = m2pix(dHgt);  // no true scaling
                                // Off-PC, text is drawn at half height.
                                if (!pelritoUtils.isPC()) { pixHgt = pixHgt / 2; }  // easier than doing a scalePointarray and looking up if zoom is correct in or out

                                // Orientation 0 is plain text. Other values are tenths of a
                                // degree, so 900 gives 90.
                                if (mmTheader.iOrien == 0)
                                {
                                    DrawMapAnnotationText(g, sText, Color.Black, pText.X, pText.Y, pixHgt);
                                }
                                else
                                {
                                    double dOrien = Convert.ToDouble(mmTheader.iOrien) / 10.0f;
                                    DrawMapAngledAnnotationTextWIN32(g, sText, Color.Black, pText.X, pText.Y, pixHgt, dOrien);
                                }
                            }

                             
                            break;
                    }
                }
                while (true);
                br.Close();
                fileStr.Close();
                fileStr.Dispose();
                
            }
            catch
            {
                // dodgy extraction or even the actual file only got transferred partially before stopping.
            }
            finally
            {
                if (fileStr != null) { fileStr.Close(); }
            }
        }


        /// <summary>
        /// Recomputes the zoom flags from _dScale; _bRoadFillOnly is left alone. mulTest is 1, or 2
        /// on small displays. Scale above mulTest gives road side only; above mulTest/2 gives roads
        /// and buildings; below mulTest/4 gives full line work. For example scale 0.75 gives roads
        /// and buildings, and 0.2 gives full line work. With mulTest 2 the cut-offs become 2, 1 and
        /// 0.5.
        /// </summary>
        void SetRedrawStyles()
        {
            // Implement Zoom rules - this is simple by having 2 types of zoom.  The detail on motorways/trunk roads and the
            // level of zoom on the main roads - only draw town blocks at decent zoom.
            bool bLODTest = true;  // this is simple by having 2 

            _bRoadSideOnly = false;
            _bRoadAndBuildOnly = false;
             _bFullLineWork = false;
			 double mulTest = 1;
			 if (_bIs320) { mulTest = 2; }
            if (bLODTest)
            {
                // if overall map display is scaled 1:2500 show road side only.
                if (_dScale > mulTest)
                {
                    _bRoadSideOnly = true;
                }
                else if (_dScale > mulTest / 2.0)
                {
                    _bRoadAndBuildOnly = true;
                }

                // if detailed map display is scaled 1 : 500 then show full line work.
                if (_dScale < mulTest/4.0) { _bFullLineWork = true; }
            }
        }
        /// <summary>
        /// Handles one group entry: resets the zoom flags, extracts the member and sends it to a
        /// reader by suffix. The BAG path containing "MasterMap" or "Mapping" marks the member as
        /// real OS. Suffix matching is case-sensitive and looks anywhere after the first character
        /// of the extracted path.
        /// </summary>
        void DrawIndividualMasterMapFile(Graphics g, string sBAG, string sMMfile, dPoint winMin, dPoint winMax)
        {

            // Sets zoom based styling.
            SetRedrawStyles();

            bool bRealOS = false;
            string sMMFileExt  = ExtractFromBAG(sBAG, sMMfile);
            if ((sBAG.Contains("MasterMap")) || (sBAG.Contains("Mapping"))) { bRealOS = true; }
            if (sMMFileExt == "") { return; }
            if (sMMFileExt.IndexOf("A.PMM")> 0)
            {
                DrawIndividualMasterMapAreaFile(g,sBAG, sMMFileExt, winMin, winMax);
            }
            if (sMMFileExt.IndexOf("L.PMM")> 0)
            {

                DrawIndividualMasterMapLineFile(g,sMMFileExt, winMin,winMax, bRealOS);
            }
            if (sMMFileExt.IndexOf("T.PMM") > 0)
            {
                // With annotation off, text is still drawn for real OS files.
                if (!_bAnno) { if (!bRealOS) { return; } }

                DrawIndividualMasterMapTextFile(g, sMMFileExt, winMin, winMax,bRealOS );
            }
        }

        /// <summary>
        /// Reads the .COL file beside the group file, one row per line: force flag, R, G, B,
        /// symbol, and an optional line style. Reading stops at the first line shorter than 5
        /// characters, including a blank line. Rows with fewer than five fields are not added, so
        /// the index taken from inxMake counts only the rows that were added. For example
        /// "1,255,0,0,3,2" gives a forced red fill, symbol 3, bold line. The table is cleared
        /// first, so a missing .COL leaves it empty.
        /// </summary>
        void LoadOverlayStyles(string sGRP)
        {
            _myOverlayStyles.Clear();

            string sColourFile = Path.ChangeExtension(sGRP, ".COL");
            if (!File.Exists(sColourFile)) { return; };
            // eg Color Text entry 1 is set red forced; Color is ARGB 32 bits = 0xFFFF0000;
            //       "1,255,255,255 " - force red; " 4,0,0,255" - color blue; 
            StreamReader sr = new System.IO.StreamReader(sColourFile);

            do
            {
                string s = sr.ReadLine();
                if (s == null) { break; }
                if (s.Length < 5) { break; }

                string[] aColors = s.Split(',');
                // min1 plus 1 anything else we decipher later.
                mmDrawingStyle mm = new mmDrawingStyle();
                if (aColors.Length > 4)
                {
                    if (aColors[0] == "1")
                    {
                        mm.bForceFill = true;
                    }
                    else { mm.bForceFill = false; }

                   // Colour values outside 0 to 255 make Color.FromArgb throw ArgumentException,
                   // which DrawVectorOverlay's catch absorbs.
                   mm.cColor = Color.FromArgb(Convert.ToInt32(aColors[1]),Convert.ToInt32(aColors[2]),Convert.ToInt32(aColors[3]));
                   mm.iSym = Convert.ToInt16(aColors[4]); 
                   mm.iLineStyle = 0;  // specified anyway from not having any existing styles.
                   //  1 - Narrow line, 2-bold, 3 - bold dot ends.
                   if (aColors.GetLength(0) > 5)
                   {
                       mm.iLineStyle = Convert.ToInt16(aColors[5]);              
                   }
                   _myOverlayStyles.Add(mm);
                }
            }
            while (true);
            sr.Close();
        }

        /// <summary>
        /// void DrawVectorOverlay(Bitmap bmp, string sGRP, double dX, double dY,double dScale) 
        /// </summary>
        /// <remarks>
        /// This is the root to draw away on the overlay image.
        /// </remarks>
        /// <param name="bmp"></param>
        /// <param name="sGRP"></param>
        /// <param name="dX"></param>
        /// <param name="dY"></param>
        /// <param name="dScale"></param>
        /// <param name="bMaster"></param>
        public void DrawVectorOverlay(Bitmap bmp, string sGRP, double dX, double dY, double dScale,bool bMaster)
        {
            try
            {
                // Don't do vector renders on small map displays - using knowledge of pixl size set up in the render vector
                _bIs320 = false;
                if (!pelritoUtils.isPC())
                {
                    // Small-display mode applies only off-PC; on a PC _bIs320 stays false whatever
                    // the width.
                    if (bmp.Width < 322) { _bIs320 = true; }
                }
                
                _winPixSize.X = bmp.Width;
                _winPixSize.Y = bmp.Height;
                _dCen.dX = dX;
                _dCen.dY = dY;
                _dScale = dScale;
                // The half-size uses integer division, so width 641 counts as 320. With 640x480,
                // centre (1000,2000) and scale 2, winMin is (360,1520) and winMax is (1640,2480).
                dPoint winMin =new dPoint(dX - (_winPixSize.X / 2) * dScale, dY - (_winPixSize.Y / 2) * dScale);
                dPoint winMax = new dPoint(dX + (_winPixSize.X / 2) * dScale, dY + (_winPixSize.Y / 2) * dScale);

                FileStream fileStrGrp = new FileStream(sGRP, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
                BinaryReader brGRP = new BinaryReader(fileStrGrp);
                byte[] comdata = null;
                long filelength = (new FileInfo(sGRP)).Length;
                comdata = brGRP.ReadBytes((int)filelength);
                brGRP.Close();

                // Does this group overlay even appear in the window, if not don't do anything.
                Stream stream = new MemoryStream(comdata);
                BinaryReader brMap = new BinaryReader(stream);
                // Loaded before the extents check, so the table holds this file's styles even if
                // nothing is drawn.
                LoadOverlayStyles(sGRP);
                // Also positions brMap for the entry loop; see isGroupInWindow for the rewind on a
                // non-zero type.
                if (!isGroupInWindow(brMap, winMin, winMax)) { brMap.Close();return; }
                

                // see if there is a MasterMap bag file ...
                string sBAG = sGRP.Replace(".GRP", ".BAG");

                if (bMaster)
                {
                    // mapgrp mastermap 50000 == OSGB_SX9962_50000
                    if (System.IO.Path.GetFileName(sGRP).Contains("OS")) { _bOptimiseLargeScaleMaps = true; }
                    else { _bOptimiseLargeScaleMaps = false; }
                }
                int iternations = 0;
                int iterMM = 0;
                // The using block disposes the Graphics once the loop ends or throws.
                using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bmp))
                {
                    do
                    {
                        pmpGroup mapGrp = new pmpGroup(brMap);
                            // this next line is a duplication but a reminder the BRMap is stream positioned at beginning of next entry
                        if (mapGrp.GRPtype == 99) { break; }

                        // Same strict extent test as isGroupInWindow, applied to each entry.
                        if (mapGrp.dptMax.dX > winMin.dX)
                        {
                            if (mapGrp.dptMin.dX < winMax.dX)
                            {
                                if (mapGrp.dptMax.dY > winMin.dY)
                                {
                                    if (mapGrp.dptMin.dY < winMax.dY)
                                    {
                                        if (_bAbortRedraw)
                                        {
                                            DrawGRPExtents(g, mapGrp);
                                        }

                                        if (mapGrp.GRPtype == 5)
                                        {
                                            DrawIndividualMasterMapFile(g, sBAG, mapGrp.sName, winMin, winMax);
                                            iterMM++;
                                        }
                                        if (mapGrp.GRPtype == 6)
                                        {
                                            // Next child GRP file
                                            string childGRPFile = Path.GetDirectoryName(sGRP)+@"\"+mapGrp.sName.Replace(".GRP","")+@"\"+mapGrp.sName;
                                            if (File.Exists(childGRPFile))
                                            {
                                                // Rather than spawn thread try simple recursive call ...
                                                DrawVectorOverlay(bmp,childGRPFile,dX,dY,dScale,false);
                                                // The recursive call cleared and reloaded the style
                                                // table, so the parent's styles are restored before
                                                // the next entry.
                                                LoadOverlayStyles(sGRP);   // the child loaded its own styles
                                                // And its' sub components ....
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        iternations++;
                    }
                    while (true);
                }
                // Close down new file info.
                brMap.Close();
                // BinaryReader.Close already closed fileStrGrp; closing it again does nothing.
                fileStrGrp.Close();
                fileStrGrp.Dispose();
                
            }
            catch
            {
                // file may be locked - dodgy transfer stream.
            }
            return;
        }

        /// <summary>
        /// public static bool GetOverlayExtents(string sGRP, ref double dLLx, ref double dLLy, ref double dURx, ref double dURy)
        /// </summary>
        /// <param name="sGRP"></param>
        /// <param name="dLLx"></param>
        /// <param name="dLLy"></param>
        /// <param name="dURx"></param>
        /// <param name="dURy"></param>
        /// <returns></returns>
        public static bool GetOverlayExtents(string sGRP, ref double dLLx, ref double dLLy, ref double dURx, ref double dURy)
        {
            try
            {
                FileStream fs = new FileStream(sGRP, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                BinaryReader br = new BinaryReader(fs);
                // The overlay extent is always in structure no.1 pmpGrp asstruct
                br.BaseStream.Seek(0, 0);
                pmpGroup mapGrp = new pmpGroup(br);
                br.Close();

                dLLx = mapGrp.dptMin.dX;
                dLLy = mapGrp.dptMin.dY;
                dURx = mapGrp.dptMax.dX; 
                dURy = mapGrp.dptMax.dY; 
            }
            catch
            {// Guess file may be locked in a thread
                return false;
            }
            return true;
        }

        /// <summary>
        /// Liang–Barsky style test of a segment against a box: 1 when some part of it lies in or
        /// crosses the box, 0 otherwise, with edges inclusive. Both ends beyond the same side are
        /// rejected at once. For box (0,0)-(10,10), the segment (-5,5)-(5,5) gives fracLow 0.5 and
        /// fracHigh 1, so the result is 1.
        /// </summary>
        int pickle(dPoint BoxMin, dPoint BoxMax,dPoint pt1, dPoint pt2)
        {

            // Return 0 - outside. Return 1 - straddles.
            // Liang barsky plus compare.
            double ptx1 = pt1.dX;
            double pty1 = pt1.dY;
            double ptx2 = pt2.dX;
            double pty2 = pt2.dY;
            double xmin = BoxMin.dX;
            double xmax = BoxMax.dX;
            double ymin = BoxMin.dY;
            double ymax = BoxMax.dY;

            double fracLow = 0;
            double fracHigh = 1;
            // Logically outside adjacent. 
            if (ptx1 < xmin)
            {
                // Each division runs only after the early returns have ruled out equal coordinates
                // on that axis, so no denominator is zero.
                if (ptx2 < xmin) { return 0; }
                fracLow = (xmin - ptx1) / (ptx2 - ptx1);
            }
            else if (ptx1 > xmax)
            {
                if (ptx2 > xmax) { return 0; }
                fracLow = (xmax - ptx1) / (ptx2 - ptx1);
            }

            if (pty1 < ymin)
            {
                if (pty2 < ymin) { return 0; }
                fracLow = Math.Max(fracLow, (ymin - pty1) / (pty2 - pty1));
            }
            else if (pty1 > ymax)
            {
                if (pty2 > ymax) { return 0; }
                fracLow = Math.Max(fracLow, (ymax - pty1) / (pty2 - pty1));
            }

            if (ptx2 < xmin)
            {
                fracHigh = (xmin - ptx1) / (ptx2 - ptx1);
            }
            else if (ptx2 > xmax)
            {
                fracHigh = (xmax - ptx1) / (ptx2 - ptx1);
            }
            if (pty2 < ymin)
            {
                fracHigh = Math.Min(fracHigh, (ymin - pty1) / (pty2 - pty1));
            }
            else if (pty2 > ymax)
            {
                fracHigh = Math.Min(fracHigh, (ymax - pty1) / (pty2 - pty1));
            }
            // For box (0,0)-(10,10) and segment (-10,5)-(5,20), fracLow is 10/15 = 0.667 and
            // fracHigh is 5/15 = 0.333, so the segment misses the box and the result is 0.
            if (fracHigh < fracLow) { return 0; }
            return 1;
        }
        /// <summary>
        /// Reads straight from the file and stops after the first entity that snaps, or at type 99.
        /// A multi-vertex line snaps when any segment touches the box; the last such segment is
        /// kept. Its ID2 is recorded, along with either that segment's two nodes or all the line's
        /// nodes. A single vertex snaps only when strictly inside the box. Exceptions are not
        /// caught here and pass to the caller.
        /// </summary>
        bool SnapIndividualMasterMapLineFile(string sMMfile, dPoint WinMin, dPoint WinMax ,bool bToLineSegment)
        {
            // This is only used to create gnss points along a line.
            // mmEntityType == 2 - Line or a segment of line getting read - so will be plotting segment by segment.
            // mmEntityType == 5 - Multi-coloured line, a line which was cut and joined to form areas in L-area.
            //                     these are composed of 2 line strips combined with shared nodes, called casings. Draw a line around edge of casings.
            // readInt16 plottable entity segment[4] -  diag[2] oldFeatureCode[2] Newfeaturecode[2] embeddedcolor[1]
            // read it forwards to read the header ok. 
            FileStream fileStr = new FileStream(sMMfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
            BinaryReader br = new BinaryReader(fileStr);
            mmFileHeader mmFileHead = new mmFileHeader(br);
            // Despite its name this is a flag; the loop ends once it is true.
            bool iSnapCount = false;
            do
            {
                mmEntityHeader mmEntHead = new mmEntityHeader(br);
                if (mmEntHead.mmEntityType == 99) { break; }

                switch (mmEntHead.mmEntityType)
                {
                    // Type 2 is line
                    case 2:
                        {
                            short sVw = br.ReadInt16();
                            dPoint wstPt = new dPoint(br);

                            dPoint[] ptAry = new dPoint[sVw];
                            ptAry[0] = new dPoint(wstPt.dX, wstPt.dY);

                            for (short i = 1; i < sVw; i++)
                            {
                                double gX = br.ReadInt16();
                                double gY = br.ReadInt16();
                                wstPt.dX += gX / 100;
                                wstPt.dY += gY / 100;

                                // Draw on it
                                ptAry[i] = new dPoint(wstPt.dX, wstPt.dY);
                            }

                            // In this do-while, continue tests !iSnapCount, which is still false
                            // at this point, so the next entity is read.
                            if (mmEntHead.inxFeatureCode == 254) { continue; ; } // road junction - alt to motorway junction but this can be bold blue dot.
                            if (mmEntHead.inxFeatureCode == 255) { continue; ; }  // temporarily remove the surpless poly codes.
                            if (mmEntHead.inxFeatureCode == 6) { continue; ; } // area restriction - this is same as mulitcasing

                            if (sVw > 1)
                            {
                                // does line enter area or has area got a node in it...
                                // first have a trawl through to see if any line segments in within snap area - better is to enclude point within polygon.

                                bool bSnap = false;
                                int iSubSnap = 0;
                                // The scan runs to the end of the line, so iSubSnap ends on the
                                // last segment that touches the box.
                                for (short i = 1; i < sVw; i++)
                                {
                                    if (pickle(WinMin, WinMax, ptAry[i - 1], ptAry[i]) == 1)
                                    {
                                        bSnap = true;
                                        iSnapCount = true;
                                        iSubSnap = i - 1;
                                    }
                                }
                                if (bSnap)
                                {
                                    _iSnappedLineNum = mmEntHead.ID2;
                                    // Only return the segment
                                    if (bToLineSegment)
                                    {
                                        _SnappedNodeList.Add(ptAry[iSubSnap]);
                                        _SnappedNodeList.Add(ptAry[iSubSnap + 1]);
                                    }
                                    else
                                    {
                                        // line length very usefull to get nodes along line f
                                        for (short i = 0; i < sVw; i++)
                                        {
                                            _SnappedNodeList.Add(ptAry[i]);
                                        }
                                    }
                                }
                            }
                            else if (sVw == 1)
                            {
                                if ((ptAry[0].dX > WinMin.dX) && (ptAry[0].dY > WinMin.dY))
                                {
                                    if ((ptAry[0].dX < WinMax.dX) && (ptAry[0].dY < WinMax.dY))
                                    {
                                        _iSnappedLineNum = mmEntHead.ID2;
                                        _SnappedNodeList.Add(ptAry[0]);
                                        iSnapCount = true;
                                    }
                                }
                            }
                        }
                        break;

                    // Type 5 is bound-area which has atleast 1 border definition. 
                    case 5:
                        {
                            // we are not interested in area fill for now, 
                            // we are just plotting the line surrounding the area that has been clipped in this boundry-area.
                            // 2 byte num of segments in boundary area
                            short ReadInt16 = br.ReadInt16();
                            // Same body skip as the line reader: 16 + 4 * (count - 1) bytes.
                            long newpos = 16 + 4 * (ReadInt16 - 1);
                            br.BaseStream.Seek(newpos, SeekOrigin.Current);
                        }
                        break;
                }
            }
            while (!iSnapCount);

            br.Close();
            return iSnapCount;
        }

        /// <summary>
        /// Only line members are searched. iSnapCnt goes up once for each file that yields a snap.
        /// </summary>
        void SnapIndividualMasterMapFile(string sBAG, string sMMfile, dPoint winMin, dPoint winMax, ref int iSnapCnt,bool bToLineSegment)
        {

            string sMMFileExt = ExtractFromBAG(sBAG, sMMfile);
            if (sMMFileExt == "") { return; }

            // Lines - any return from this is wipe all lines.
            if (sMMFileExt.IndexOf("L.PMM") > 0)
            {
                if (SnapIndividualMasterMapLineFile(sMMFileExt, winMin, winMax, bToLineSegment))
                {
                    iSnapCnt++; ;
                }
            }
        }
        /// <summary>
        /// The box half-width is 10 pixels in map units, 10 * _dScale from the last draw. If
        /// nothing has been drawn yet, _dScale is 0 and the box is empty. Passing -100 asks for a
        /// fixed 10 units and resets the count to 0. The node list is cleared only when the count
        /// is 0 on entry, so non-zero counts and child recursion add to earlier results. Nothing
        /// here catches file errors.
        /// </summary>
        public void SnapVectorOverlay(string sGRP, double dX, double dY, ref int iSnapCount, bool bToLineSegment)
        {
            // Inspect all the overlay GRPS and see if one node falls in captured box.
            double dDelta = 10 * _dScale;
            if (iSnapCount == -100) // -100 send signal to pick closest link within 10 metres.
            {
                dDelta = 10.0;
                iSnapCount = 0;
            }
            if (iSnapCount == 0) { _SnappedNodeList.Clear(); }
            dPoint WinMin = new dPoint(dX-dDelta, dY-dDelta);
            dPoint WinMax = new dPoint(dX + dDelta, dY + dDelta);

            FileStream fsGRP = new FileStream(sGRP, FileMode.Open, FileAccess.Read, FileShare.ReadWrite); ;
            BinaryReader brGRP = new BinaryReader(fsGRP);

            // If the group does not reach the box, the reader is closed and nothing is added.
            if (!isGroupInWindow(brGRP, WinMin, WinMax))
            {
                brGRP.Close();
                return;
            }

            // see if there is a MasterMap bag file ...
            string sBAG = sGRP.Replace(".GRP", ".BAG");

            do
            {
                pmpGroup mapGrp = new pmpGroup(brGRP);
                // this next line is a duplication but a reminder the BRMap is stream positioned at beginning of next entry
                if (mapGrp.GRPtype == 99) { break; }

                // Same strict extent test as the drawing loop, against the snap box.
                if (mapGrp.dptMax.dX > WinMin.dX)
                {
                    if (mapGrp.dptMin.dX < WinMax.dX)
                    {
                        if (mapGrp.dptMax.dY > WinMin.dY)
                        {
                            if (mapGrp.dptMin.dY < WinMax.dY)
                            {
                                if (mapGrp.GRPtype == 5)
                                {
                                    SnapIndividualMasterMapFile(sBAG, mapGrp.sName, WinMin, WinMax, ref iSnapCount, bToLineSegment);
                                }
                                if (mapGrp.GRPtype == 6)
                                {
                                    // Next child GRP file
                                    string childGRPFile = Path.GetDirectoryName(sGRP) + @"\" + mapGrp.sName.Replace(".GRP", "") + @"\" + mapGrp.sName;
                                    if (File.Exists(childGRPFile))
                                    {
                                        // Rather than spawn thread try simple recursive call ...
                                        SnapVectorOverlay(childGRPFile, dX, dY, ref iSnapCount, bToLineSegment);
                                        // And its' sub components ....
                                    }
                                }
                            }
                        }
                    }
                }
            }
            while (true);

            // Close down new file info.
            brGRP.Close();
            return;
        }

        /// <summary>
        /// Returns the live list, not a copy, so a later snap that starts with count 0 clears what
        /// the caller is holding.
        /// </summary>
        public List<dPoint> GetSnappedNodeList(ref int iLineNum)
        {
            iLineNum = _iSnappedLineNum;
            return _SnappedNodeList;
        }

       /// <summary>
       /// Takes effect on the next area draw; SetRedrawStyles does not reset it.
       /// </summary>
       public void SetRoadFillOnly(bool bON)
        {
            _bRoadFillOnly = bON;
        }

       /// <summary>
       /// Read by DrawIndividualMasterMapFile for each text member on the next draw.
       /// </summary>
       public void SetAnno(bool bON)
       {
           _bAnno = bON;
       }
    }
}
