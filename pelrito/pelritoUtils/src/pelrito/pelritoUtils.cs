/*
 * Static helpers for a surveying-style program: angle conversion, bearing and distance geometry,
 * comma-separated 3D points, forgiving string-to-number parsing, file and process helpers, and
 * locating data folders. Folder lookup is a chain: GetOSFolder builds on GetMyKmaticFolder, which
 * uses isPC, a redirect file beside the executable, or the user's documents folder. GetOSFolder
 * also reads a fallback path through GetSetting, which extracts one field from a flat JSON-like
 * text with ExtractJSONfield. Most helpers report failure as an empty string, zero or false
 * instead of throwing.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Principal;
using System.Diagnostics;


namespace pelrito
{
	class pelritoUtils
	{

		public class dPT3d
		{
			public dPT3d(double dx, double dy, double dz)
			{
				X = dx;
				Y = dy;
				Z = dz;
			}
			public dPT3d(string sXYZ)
			{
				X = 0;
				Y = 0; 
				Z = 0; 
				if (sXYZ.Length>0)
				{
					string[] p = sXYZ.Split(new char[]{','});
					if (p.Length > 0 ){ X = ToDouble(p[0]);}
					if (p.Length > 1 ){ Y = ToDouble(p[1]);}
					if (p.Length > 2 ){ Z =  ToDouble(p[2]);}
					
				}
			}
			public double X;
			public double Y;
			public double Z;
		}
		
		public static double asRads(double dDegs)
		{
			// Dividing by 180/π is the same as multiplying by π/180.
			return dDegs / (180 / Math.PI);
		}
		public static double asDegs(double dRads)
		{
			// Only one wrap is applied, so 7 rad (401.07°) becomes 41.07 and -1 rad (-57.3°)
			// becomes 302.7.
			double d = dRads * (180 / Math.PI);
			if (d > 360) { d -= 360; }
			if (d < 0) { d += 360; }
			return d;
		}

		public static string getAppPath()
		{
			string s = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName);
			// A trailing backslash is removed so callers can always append "\\name".
			s = s.TrimEnd(new char[] { '\\' });
			return s;
		}
		public static string ReadCompleteFile(string sFile)
		{
			string s = "";
			if (!File.Exists(sFile)) { return s; }
			StreamReader r = new StreamReader(sFile);
			s = r.ReadToEnd();
			r.Close();
			return s;

		}

		/// <summary>
		/// Expects an unquoted key followed directly by a quoted value. Prefixing a comma lets the
		/// first field match the same ",key:" pattern as the rest. Example: field B in
		/// {A:"hello",B:"x"} is found at index 10, i moves to the opening quote at 13, and the
		/// closing quote at 15 gives "x".
		/// </summary>
		public static string ExtractJSONfield(string sField, string sJSON)
		{
			if (sField == "") { return ""; }
			sField = "," + sField + ":";
			sJSON = "," + sJSON.Replace(System.Environment.NewLine, "").Trim(new char[] { '{' });
			int i;
			int j;
			i = sJSON.IndexOf(sField);
			// An exact-case match is tried first and a case-insensitive one only if that fails.
			if (i == -1) { i = sJSON.ToLower().IndexOf(sField.ToLower()); }
			if (i == -1) { return ""; }
			i = i + sField.Length;
			j = sJSON.IndexOf('"', i + 1);
			if (j == -1) { return ""; }
			string sReturn = sJSON.Substring(i + 1, j - i - 1);
			return sReturn;
		}

		public static string GetSetting(string strSetting, string strSettingFile)
		{

			
			if (!File.Exists(strSettingFile)) { return ""; }
			StreamReader r = new StreamReader(strSettingFile);
			string sJSON = r.ReadToEnd();
			r.Close();
			return ExtractJSONfield(strSetting, sJSON);

		}

		public static bool DeleteFile(string sTarget)
		{
			if (!File.Exists(sTarget)) { return true; }
			try
			{
				File.Delete(sTarget);
			}
			catch
			{
			}
			// Success is judged by whether the file is gone, not by the caught exception.
			if (File.Exists(sTarget)) { return false; }
			return true;
		}

		public static bool DeleteFiles(string sFolder, string sWild)
		{
			bool bRet = true;
			// A missing folder counts as nothing left to delete.
			if (!Directory.Exists(sFolder)) { return true; }
			string[] s = Directory.GetFiles(sFolder, sWild);
			
			foreach (string f in s)
			{
				// Keeps deleting after a failure and reports false if any file stayed.
				if (!DeleteFile(f)) { bRet = false; }
			}
			return bRet;
		}

		public static bool isPC()
		{
			OperatingSystem os;

			os = Environment.OSVersion;
			// Every platform except Windows CE counts as a PC.
			if (os.Platform == PlatformID.WinCE) { return false; }
			return true;
		}

		public static string GetMyDocsFolder()
		{
			string s = "";
			try
			{
				s = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			}
			catch
			{
				s = "";
			}
			return s;
		}
		public static string GetMyKmaticFolder()
		{
			// On a PC, a Redirect.txt beside the executable may hold another folder, used only if
			// it exists. On Windows CE, a marker file switches to the storage card.
			if (isPC())
			{
				string s = getAppPath() + "\\Redirect.txt";
				if (File.Exists(s))
				{
					//PC avec redirection possible
					string rd = pelritoUtils.ReadCompleteFile(s);
					rd = rd.Replace(System.Environment.NewLine,"");
					if (Directory.Exists(rd)) { return rd; }
				}

			} 
			else
			{
				if (File.Exists("\\RunFromSD.mrk")) {return "\\Storage Card\\My Documents\\K-Matic";}
			}
			return GetMyDocsFolder() + "\\K-matic";
		}
		public static string GetOSFolder()
		{
			//Par défaut le dossier OS data est le OSdata dans mes documents/K-matic

			string s = GetMyKmaticFolder() + "\\OS Data";
			// The alternative folder comes from the ALTERNATIVEFOLDER field of K-Overlay.txt. The
			// default path is still returned when neither folder exists.
			if (Directory.Exists(s)) { return s; } //Si existe c'est le normal
			//Sinon on va regarder les settings
			string s2 = GetMyKmaticFolder() + "\\K-Overlay.txt";
			string sRet = GetSetting("ALTERNATIVEFOLDER", s2);
			if (Directory.Exists(sRet)) { return sRet; }
			return s;

		}

		public static double ToDouble(string sVal)
		{
			double d = 0;
			try
			{
				if (sVal == "") { return 0; }
				// Convert uses the current culture, so the decimal separator depends on system
				// settings. Any parse error gives 0.
				d = Convert.ToDouble(sVal);
			}
			catch
			{
			}
			return d;
		}
		public static float ToFloat(string sVal)
		{
			float d = 0;
			try
			{
				if (sVal == "") { return 0; }
				d = Convert.ToSingle(sVal);
			}
			catch
			{
			}
			return d;
		}
		public static int ToInt(string sVal)
		{
			int d = 0;
			try
			{
				if (sVal == "") { return 0; }
				d= Convert.ToInt32(sVal);
			}
			catch
			{
			}
			return d;
		}

		/// <summary>
		/// The bearing is in radians clockwise from north, so sin goes to easting and cos to
		/// northing.
		/// </summary>
		public static void BrgDistCalc2D(
			double e1, double n1,
			double radha, double hdist,
			ref double nE, ref double nN)
		{
			nE = e1 + (Math.Sin(radha) * hdist);
			nN = n1 + (Math.Cos(radha) * hdist);
		}

		public static void BrgDistCalc3D(
			double e1, double n1, double z1,
			double radha,
			double radVa,
			double sd,
			ref double nE, ref double nN, ref double nZ
			)
		{
			//Calcule le pt d'arrivée avec distance oblique

			double dd = sd * Math.Sin(radVa);

			nE = e1 + Math.Sin(radha) * dd;
			nN = n1 + Math.Cos(radha) * dd;
			double hdist = sd * Math.Cos(radVa);
			nZ = z1 + hdist;
		}
		
		public static double GetDist(double x1, double y1, double x2, double y2)
		{
			double dx = x1 - x2;
			double dy = y1 - y2;
			return Math.Sqrt((dx * dx) + (dy * dy));
		}

		public static double GetDist3d(double x1, double y1, double z1, double x2, double y2, double z2)
		{
			double dx = x1 - x2;
			double dy = y1 - y2;
			double dz = z1 - z2;
			return Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz));
		}

		public static bool StartNewApp(string strEXE, string strArg, bool bCheckexists, bool bWait)
		{
				// Skipping the check lets the OS resolve bare executable names.
				if (bCheckexists && !System.IO.File.Exists(strEXE)) { return false; } //On peut lancer des apps sans chemin complet et que le os trouvera tout seul.
				System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo(); 
				startInfo.FileName = strEXE;
				startInfo.Arguments = strArg;
				startInfo.WorkingDirectory = Path.GetDirectoryName(strEXE);
				try
				{
					using (Process P1 = System.Diagnostics.Process.Start(startInfo))
					{
						if (bWait)
						{ P1.WaitForExit(); }
					}
					
				}
				catch (Exception)
				{
					return false;
				}
				
			return true;
		}

		/// <summary>
		/// Returns radians clockwise from north (+Y) in [0, 2π). Coincident points give 0.
		/// </summary>
		public static double GetBearing(double x1, double y1, double x2, double y2)
		{
			double dx = x2 - x1;
			double dy = y2 - y1;
			try
			{
				if (dx == 0)
				{
					if (dy == 0) { return 0; }              //Non défini
					if (dy > 0) { return 0; }               //Vers le nord
					if (dy < 0) { return (Math.PI); }       //Vers le sud
				}
				if (dy == 0)
				{
					if (dx > 0) { return (Math.PI / 2); } //Vers l'est
					if (dx < 0) { return (Math.PI / 2) * 3; }       //Vers l'ouest
				}
				// direction non alignée aux points cardinaux:
				double drad = Math.Abs(Math.Atan(dx / dy));	//nord
				// Example: dx=1, dy=-1 gives |atan(-1)| = π/4, then π - π/4 = 3π/4.
				if ((dx > 0) && (dy < 0)) { drad = Math.PI - drad; } //sud est
				if (dx < 0)
				{
					if (dy < 0) { drad = Math.PI + drad; } //sud Ouest
					if (dy > 0) { drad = ((2 * Math.PI) - drad); } //nord ouest
				}
				return drad;
				
			}
			catch
			{
				return 0; //Si err non défini
			}
				
			
		}

		public static bool CopyFile(string sSource, string sTarget)
		{
			try
			{
				// An existing target is overwritten.
				System.IO.File.Copy(sSource, sTarget, true);
				return true;
			}
			catch
			{
				return false;
			}

		}
		public static bool RenameFile(string sSource, string sTarget)
		{
			try
			{
				System.IO.File.Move(sSource, sTarget);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public static string StandardDate(DateTime d, bool bWithTime)
		{
			// '/' in a custom format prints the current culture's date separator. The time uses
			// the 24-hour clock.
			string sRet = d.ToString("dd/MM/yyyy");
			if (bWithTime)
			{
				sRet += d.ToString(" HH:mm:ss");
			}
			return sRet;
		}
	}
}
