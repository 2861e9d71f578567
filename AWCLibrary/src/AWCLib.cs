/*
 * Wraps the native AWCLib.dll device-query and device-control entry points for managed callers.
 * Every public method reaches one import in the private AWCDll class, either directly or through a
 * sibling overload, inside a try block that swallows any exception. When a call throws, the method
 * returns a preset default instead: false, 0, an UNKNOWN or NONE enum member, an empty string or
 * null. So a missing DLL or entry point shows up as a default value, not an exception. Raw native
 * integers are cast straight into the enums declared here, and two overloads turn packed revision
 * numbers into text. The methods share no state and need no call order.
 */
using System.Text;

namespace AWCLibrary
{
    public static class AWCLib
    {
        //-------------------------------------------------------------------------
        // AWCUtil APIs.
        //-------------------------------------------------------------------------
        public enum TRIMBLE_MODEL_ID : int
        {
            /// <summary>
            /// GetModelNumber returns UNKNOWN when the native call throws; any other native value
            /// is cast in unchecked, so a number not listed here still comes through as a bare enum
            /// value.
            /// </summary>
            UNKNOWN = 0,
            TRIMBLE_MODEL_RECON = 4,
            TRIMBLE_MODEL_RANGERX = 6,
            TRIMBLE_MODEL_NOMAD = 8,
            TRIMBLE_MODEL_RANGER_3 = 11,
            TRIMBLE_MODEL_JUNO_T41 = 14,
            /// <summary>
            /// These two names share the value 14, so a model read as 14 equals both in
            /// comparisons, and a switch can hold only one case label for that value.
            /// </summary>
            TRIMBLE_MODEL_JUNO_SERIES5 = 14,
        };

        // Shared API values.
        public enum KEYPAD_TYPE : int
        {
            R3_KEYPAD_ABCD_TYPE_0 = 0,
            R3_KEYPAD_ABCD_TYPE_4 = 4,
            R3_KEYPAD_QWERTY_TYPE_8 = 8,
            R3_KEYPAD_QWERTY_TYPE_12 = 12,
            /// <summary>
            /// 0xFF is the largest value the byte from the native keypad call can carry;
            /// BuiltInKeypadStyle also returns it when that call throws.
            /// </summary>
            UNKNOWN = 0xFF
        };

        /// <summary>
        /// BuiltInXbayInfo reports XBAY_TYPE_NONE both when the native call fails and when it
        /// reports 0; XBAY_TYPE_UNKNOWN can only come from a native value of 1.
        /// </summary>
        public enum XBAY_TYPE : int
        {
            XBAY_TYPE_NONE = 0,
            XBAY_TYPE_UNKNOWN = 1,
            XBAY_TYPE_CIRRONET_2410 = 2,
            XBAY_TYPE_PACCREST_PDLRXO = 3,
        };

        /// <summary>
        /// GetBuiltInCameraType casts a native uint into this int-based enum, so in an unchecked
        /// context a native 0xFFFFFFFF lands on UNKNOWN (-1), the same value returned when the call
        /// throws.
        /// </summary>
        public enum TRIMBLE_CAMERA_TYPE : int
        {
            UNKNOWN = -1,
            OV2630 = 0,
            OV2640 = 1,
            OV5630 = 2
        };

        /// <summary>
        /// Holds the raw P/Invoke signatures, kept private so callers only reach them through the
        /// exception-catching wrappers below. Under default marshaling, bool returns and parameters
        /// travel as 4-byte Win32 BOOL values, and each StringBuilder is passed as a writable
        /// buffer whose capacity must cover the size argument sent with it.
        /// </summary>
        private static class AWCDll
        {
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool GetSerialNumber(StringBuilder strUnitSerialNumber, int nSize);
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetProductOSRevision();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetProductOSBuild();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetCPUSpeed();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetMemorySize();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetProcessorRevision();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetFlashSize();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetModelNumber();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInBluetoothAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInWiFiAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInXbayInfo(out uint nType, StringBuilder sbName, ref uint nNameLen);
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInGPSAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportCameraAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetCardportCameraType();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInWanAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportTorchAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool GetCardportTorchStatus();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportSwitchTorchState(bool nOnOff);
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CcxSupportAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool GetCcxSupportEnabled();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool EnableCcxSupport(bool bOnOff);
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern byte BuiltInKeypadStyle();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportSDAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportCFAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportUSBHostAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool CardportCirronetAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInRFIDAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint BuiltInRFIDType();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool BuiltInScannerAvailable();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint BuiltInScannerType();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint BuiltInGPSType();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool GetLedMuteStatus();
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern bool SetLedMute(bool bOnOff);
            [System.Runtime.InteropServices.DllImport("AWCLib.dll")]
            public static extern uint GetEMMCSize();
        };


        #region Cod Trimble


        #region UPDATE
        /// <summary>
        /// Returns the native success flag and sets the serial text only on success; on failure or
        /// an exception the out value stays an empty string, never null.
        /// </summary>
        public static bool GetSerialNumber(out string strUnitSerialNumber)
        {
            StringBuilder sb = new StringBuilder(32);
            strUnitSerialNumber = "";
            bool bRet = false;
            try
            {
                // The size passed must not exceed the builder's capacity of 32, or the native side
                // could write past the buffer; change both numbers together.
                bRet = AWCDll.GetSerialNumber(sb, 32);
            }
            catch { }

            if (bRet)
                strUnitSerialNumber = sb.ToString();

            return bRet;
        }

        /// <summary>
        /// Returns the packed revision as the native side gives it; 0 is also what an exception
        /// yields, so callers cannot tell a failed call from a native 0.
        /// </summary>
        public static uint GetProductOSRevision()
        {
            uint uiRevision = 0;

            try
            {
                uiRevision = AWCDll.GetProductOSRevision();
            }
            catch { }

            return uiRevision;
        }

        /// <summary>
        /// Formats the packed revision byte by byte, most significant first, and sets null when the
        /// value is 0, whether reported or caused by an exception.
        /// </summary>
        public static void GetProductOSRevision(out string revision)
        {
            uint value = 0;

            try
            {
                value = AWCDll.GetProductOSRevision();
            }
            catch { }

            if (value != 0)
            {
                // For example, 0x01020300 gives "1.2.3": the top three bytes are 0x01, 0x02 and
                // 0x03.
                revision = ((value >> 24) & 0xff).ToString() + "." + ((value >> 16) & 0xff).ToString() + "." + ((value >> 8) & 0xff).ToString();
                if ((value & 0xff) != 0)
                    revision = revision + "." + ((value & 0xff)).ToString();
            }
            else
                revision = null;
        }

        /// <summary>
        /// Same pattern as the revision getter: the native build number, or 0 if the call throws.
        /// </summary>
        public static uint GetProductOSBuild()
        {
            uint uiBuild = 0;

            try
            {
                uiBuild = AWCDll.GetProductOSBuild();
            }
            catch { }

            return uiBuild;
        }

        /// <summary>
        /// Returns the native value unchanged; its unit is set by the native side, and 0 means
        /// either a reported 0 or an exception.
        /// </summary>
        public static uint GetCPUSpeed()
        {
            uint uiSpeed = 0;

            try
            {
                uiSpeed = AWCDll.GetCPUSpeed();
            }
            catch { }

            return uiSpeed;
        }

        /// <summary>
        /// Passes the native figure through untouched; an exception leaves 0.
        /// </summary>
        public static uint GetMemorySize()
        {
            uint uiSizeKB = 0;

            try
            {
                uiSizeKB = AWCDll.GetMemorySize();
            }
            catch { }

            return uiSizeKB;
        }


        /// <summary>
        /// Uses an out parameter, not a return value, so the string overload can share the name;
        /// revision is 0 when the native call throws.
        /// </summary>
        public static void GetProcessorRevision(out uint revision)
        {
            uint uiRevision = 0;

            try
            {
                uiRevision = AWCDll.GetProcessorRevision();
            }
            catch { }
            revision = uiRevision;
        }
        /// <summary>
        /// Builds a readable name from the numeric revision fetched by the uint overload, so the
        /// native library is called once per call here.
        /// </summary>
        public static void GetProcessorRevision(out string revision)
        {
            uint value;

            GetProcessorRevision(out value);

            // Because a thrown native call leaves 0, that case produces the first name below
            // rather than a separate failure text.
            switch (value)
            {
                case 0x00: revision = "OMAP35x (1.0)"; break;
                case 0x01: revision = "OMAP35x (2.0)"; break;
                case 0x02: revision = "OMAP35x (2.1)"; break;
                case 0x03: revision = "OMAP35x (2.0 CRC)"; break;
                case 0x04: revision = "OMAP35x (2.1 CRC)"; break;
                case 0x05: revision = "OMAP35x (3.0)"; break;
                case 0x06: revision = "OMAP35x (3.1)"; break;
                case 0x07: revision = "OMAP35x (3.1.1)"; break;
                case 0x10: revision = "AM37x (1.0)"; break;
                case 0x11: revision = "AM37x (1.1)"; break;
                case 0x12: revision = "AM37x (1.2)"; break;
                // Unlisted codes fall back to eight-digit uppercase hex, so 0x20 becomes
                // "0x00000020".
                default: revision = string.Format("0x{0:X8}", value); break;
            }
        }

        /// <summary>
        /// Passes the native flash figure through; 0 on exception.
        /// </summary>
        public static uint GetFlashSize()
        {
            uint uiSizeKB = 0;

            try
            {
                uiSizeKB = AWCDll.GetFlashSize();
            }
            catch { }

            return uiSizeKB;
        }

        public static TRIMBLE_MODEL_ID GetModelNumber()
        {
            TRIMBLE_MODEL_ID nModel = TRIMBLE_MODEL_ID.UNKNOWN;

            try
            {
                // The cast does not check that the number is a declared member, so callers
                // switching on the result should keep a default branch.
                nModel = (TRIMBLE_MODEL_ID)AWCDll.GetModelNumber();
            }
            catch { }

            return nModel;
        }

        /// <summary>
        /// Each Available method below returns the native answer, and false if the call throws, so
        /// false covers both "absent" and "could not ask".
        /// </summary>
        public static bool BuiltInBluetoothAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInBluetoothAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool BuiltInWiFiAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInWiFiAvailable();
            }
            catch { }
            return bRet;
        }


        /// <summary>
        /// Both out values are set up front and replaced only when the native call reports success,
        /// so callers get NONE and an empty name on failure.
        /// </summary>
        public static bool BuiltInXbayInfo(out XBAY_TYPE nType, out string strName)
        {
            StringBuilder sb = new StringBuilder(32);
            uint nSize = 32, nXbayType = 0;
            strName = "";
            nType = XBAY_TYPE.XBAY_TYPE_NONE;
            bool bRet = false;
            try
            {
                // nSize starts equal to the builder's capacity; the native side may update it
                // through the ref, but that value is not used afterward.
                bRet = AWCDll.BuiltInXbayInfo(out nXbayType, sb, ref nSize);
            }
            catch { }
            if (bRet)
            {
                strName = sb.ToString();
                // The native type number is cast without range checks, so values above 3 come back
                // as undeclared XBAY_TYPE values.
                nType = (XBAY_TYPE)nXbayType;
            }

            return bRet;
        }

        public static bool BuiltInGPSAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInGPSAvailable();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// The public name says built-in, but this calls the native cardport camera entry; search
        /// for CardportCameraAvailable when tracing it to the library.
        /// </summary>
        public static bool BuiltInCameraAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportCameraAvailable();
            }
            catch { }
            return bRet;
        }

        public static TRIMBLE_CAMERA_TYPE GetBuiltInCameraType()
        {
            TRIMBLE_CAMERA_TYPE nType = TRIMBLE_CAMERA_TYPE.UNKNOWN;
            try
            {
                // Native results other than 0 to 2 are kept as bare numbers; UNKNOWN is also the
                // default when the call throws.
                nType = (TRIMBLE_CAMERA_TYPE)AWCDll.GetCardportCameraType();
            }
            catch { }
            return nType;
        }

        public static bool BuiltInWanAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInWanAvailable();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// Maps to the native torch entry points; the flashlight status and switch methods below
        /// use the same cardport torch calls.
        /// </summary>
        public static bool BuiltInFlashlightAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportTorchAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool GetFlashlightStatus()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.GetCardportTorchStatus();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// Returns the native success flag for the switch; an exception also gives false, so a
        /// false result does not show the torch's state, which GetFlashlightStatus must be asked
        /// for.
        /// </summary>
        public static bool SwitchFlashlightState(bool nOnOff)
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportSwitchTorchState(nOnOff);
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// The three CCX methods form a query, read and set trio; check availability before
        /// enabling, since each returns false both on failure and when unsupported.
        /// </summary>
        public static bool CcxSupportAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CcxSupportAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool GetCcxSupportEnabled()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.GetCcxSupportEnabled();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// The result is the native call's success flag, not the new enabled state; read
        /// GetCcxSupportEnabled to confirm.
        /// </summary>
        public static bool EnableCcxSupport(bool bOnOff)
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.EnableCcxSupport(bOnOff);
            }
            catch { }
            return bRet;
        }

        public static KEYPAD_TYPE BuiltInKeypadStyle()
        {
            KEYPAD_TYPE nStyle = KEYPAD_TYPE.UNKNOWN;

            try
            {
                // The native byte widens to int before the enum cast, so any byte value, listed or
                // not, can come back.
                nStyle = (KEYPAD_TYPE)AWCDll.BuiltInKeypadStyle();
            }
            catch { }

            return nStyle;
        }

        /// <summary>
        /// SD, CF, USB host and Cirronet checks call the matching native Cardport entry points
        /// despite the BuiltIn names.
        /// </summary>
        public static bool BuiltInSDAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportSDAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool BuiltInCFAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportCFAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool BuiltInUSBHostAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportUSBHostAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool BuiltInCirronetAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.CardportCirronetAvailable();
            }
            catch { }
            return bRet;
        }

        public static bool BuiltInRFIDAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInRFIDAvailable();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// Returns a raw type code, as no enum is defined for it; 0 is both the exception default
        /// and a possible native value, so check BuiltInRFIDAvailable first.
        /// </summary>
        public static uint BuiltInRFIDType()
        {
            uint uiRet = 0;

            try
            {
                uiRet = AWCDll.BuiltInRFIDType();
            }
            catch { }
            return uiRet;
        }

        public static bool BuiltInScannerAvailable()
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.BuiltInScannerAvailable();
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// Raw scanner type code with the same 0 default as the RFID type; pair it with
        /// BuiltInScannerAvailable.
        /// </summary>
        public static uint BuiltInScannerType()
        {
            uint uiRet = 0;

            try
            {
                uiRet = AWCDll.BuiltInScannerType();
            }
            catch { }
            return uiRet;
        }

        /// <summary>
        /// Raw GPS type code, 0 if the call throws; BuiltInGPSAvailable tells whether the value
        /// means anything.
        /// </summary>
        public static uint BuiltInGPSType()
        {
            uint uiRet = 0;

            try
            {
                uiRet = AWCDll.BuiltInGPSType();
            }
            catch { }
            return uiRet;
        }

        /// <summary>
        /// Reads the LED mute state; false is returned both when unmuted and when the call throws.
        /// </summary>
        public static bool GetLedMuteStatus()
        {
            bool bRet = false;

            try
            {
                bRet = AWCDll.GetLedMuteStatus();
            }
            catch { }

            return bRet;
        }

        /// <summary>
        /// Returns whether the native set call succeeded, with false also covering an exception;
        /// read GetLedMuteStatus to see the resulting state.
        /// </summary>
        public static bool SetLedMute(bool bOnOff)
        {
            bool bRet = false;
            try
            {
                bRet = AWCDll.SetLedMute(bOnOff);
            }
            catch { }
            return bRet;
        }

        /// <summary>
        /// Passes the native eMMC figure through; 0 if the call throws.
        /// </summary>
        public static uint GetEMMCSize()
        {
            uint uiSizeKB = 0;

            try
            {
                uiSizeKB = AWCDll.GetEMMCSize();
            }
            catch { }

            return uiSizeKB;
        }
        #endregion
        #endregion


    }
}
