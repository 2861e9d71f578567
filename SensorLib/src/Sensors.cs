/*
 * Wraps the exports of the native AWCSensors.dll for four sensor kinds in static classes, and each
 * wrapper catches any exception from its P/Invoke call and returns a fixed default instead. Every
 * sensor class follows the same pattern. Init returns an IntPtr context, the other calls take that
 * context, and Deinit hands it back to the DLL. WaitForEvent blocks in native code for up to a
 * timeout and reports a DEVICE_EVENT, with CancelWait taking the same context. The enums and
 * structs here cross the native boundary by value, so their member order and field layout form
 * part of the contract with the DLL.
 */
using System;
using System.Runtime.InteropServices;

namespace SensorLib
{
    /// <summary>
    /// Marshaled as its underlying int, so event_failed is 0, event_canceled is 1, event_timeout is
    /// 2 and event_ok is 3; reordering the members would change what the native results mean. Every
    /// WaitForEvent wrapper falls back to event_failed.
    /// </summary>
    public enum DEVICE_EVENT
    {
        event_failed,
        event_canceled,
        event_timeout,
        event_ok
    }

    /// <summary>
    /// Passed to native code as an int from 0 (PERSPECTIVE_SCREEN_0) to 7 (PERSPECTIVE_CAMERA_270),
    /// so the member order fixes the values the DLL receives.
    /// </summary>
    public enum DEVICE_PERSPECTIVE
    {
        PERSPECTIVE_SCREEN_0,
        PERSPECTIVE_SCREEN_90,
        PERSPECTIVE_SCREEN_180,
        PERSPECTIVE_SCREEN_270,
        PERSPECTIVE_CAMERA_0,
        PERSPECTIVE_CAMERA_90,
        PERSPECTIVE_CAMERA_180,
        PERSPECTIVE_CAMERA_270
    }

    /// <summary>
    /// Compass calls are the only ones here with both a sample period pair and a perspective setter
    /// alongside the data reads, plus a calibration dialog call that takes no sensor context.
    /// </summary>
    public static class Compass
    {
        /// <summary>
        /// Uses the default sequential layout: two doubles followed by three 32-bit ints. Changing
        /// the field order or types would shift how the native fill lands in the struct.
        /// </summary>
        public struct COMPASS_DATA
        {
            public double nHeading;
            public double uHeading;
            public Int32 uRawX;
            public Int32 uRawY;
            public Int32 uRawZ;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassDeinit(IntPtr pContext);
        /// <summary>
        /// Both a native false and any exception thrown by the call give false, so the caller
        /// cannot tell them apart. With the default marshaling, the extern bool result is read as a
        /// 4-byte Win32 BOOL.
        /// </summary>
        public static bool Deinit(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = CompassDeinit(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern IntPtr CompassInit();
        /// <summary>
        /// If the call throws, for example DllNotFoundException when the DLL cannot be loaded or
        /// EntryPointNotFoundException, the result stays IntPtr.Zero.
        /// </summary>
        public static IntPtr Init()
        {
            IntPtr nRet = IntPtr.Zero;
            try
            {
                nRet = CompassInit();
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassGetData(IntPtr pContext, out COMPASS_DATA data);
        public static bool GetData(IntPtr pContext, out COMPASS_DATA data)
        {
            bool nRet = false;
            try
            {
                nRet = CompassGetData(pContext, out data);
            }
            catch
            {
                // C# requires an out parameter to be assigned on every path, so the catch hands
                // back a zeroed struct with all five fields at 0.
                data = new COMPASS_DATA();
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassGetHeading(IntPtr pContext, out double nHeading);
        /// <summary>
        /// On an exception the heading comes back as 0 and the result as false, so callers should
        /// check the bool before trusting the number.
        /// </summary>
        public static bool GetHeading(IntPtr pContext, out double nHeading)
        {
            bool nRet = false;
            try
            {
                nRet = CompassGetHeading(pContext, out nHeading);
            }
            catch
            {
                nHeading = 0;
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassSetSamplePeriod(IntPtr pContext, uint milliseconds);
        /// <summary>
        /// The milliseconds value is passed through unchanged. No range is checked on this side, so
        /// 0 and uint.MaxValue both reach the DLL.
        /// </summary>
        public static bool SetSamplePeriod(IntPtr pContext, uint milliseconds)
        {
            bool nRet = false;
            try
            {
                nRet = CompassSetSamplePeriod(pContext, milliseconds);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassGetSamplePeriod(IntPtr pContext, out uint milliseconds);
        /// <summary>
        /// Like GetHeading, it assigns the out value only in the catch, because a successful call
        /// lets the native side write it.
        /// </summary>
        public static bool GetSamplePeriod(IntPtr pContext, out uint milliseconds)
        {
            bool nRet = false;
            try
            {
                nRet = CompassGetSamplePeriod(pContext, out milliseconds);
            }
            catch
            {
                milliseconds = 0;
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern DEVICE_EVENT CompassWaitForEvent(IntPtr pContext, uint dwTimeout);
        /// <summary>
        /// dwTimeout goes to native code as is. If the call throws, event_failed (0) is returned
        /// and no wait happens.
        /// </summary>
        public static DEVICE_EVENT WaitForEvent(IntPtr pContext, uint dwTimeout)
        {
            DEVICE_EVENT nRet = DEVICE_EVENT.event_failed;
            try
            {
                nRet = CompassWaitForEvent(pContext, dwTimeout);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassCancelWait(IntPtr pContext);
        /// <summary>
        /// Exposed next to WaitForEvent and keyed by the same context. A thrown exception reads as
        /// false.
        /// </summary>
        public static bool CancelWait(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = CompassCancelWait(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassSetPerspective(IntPtr pContext, DEVICE_PERSPECTIVE perspective);
        public static bool SetPerspective(IntPtr pContext, DEVICE_PERSPECTIVE perspective)
        {
            bool nRet = false;
            try
            {
                nRet = CompassSetPerspective(pContext, perspective);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool CompassShowCalibDlg(IntPtr hwndParent);
        /// <summary>
        /// Takes a parent window handle rather than a sensor context, so it does not depend on a
        /// value from Compass.Init.
        /// </summary>
        public static bool ShowCalibDialog(IntPtr hwndParent)
        {
            bool nRet = false;
            try
            {
                nRet = CompassShowCalibDlg(hwndParent);
            }
            catch
            {
            }
            return nRet;
        }
    }

    /// <summary>
    /// Proximity offers a single integer reading plus the Init, Deinit, wait and cancel set, with
    /// no sample period or perspective calls.
    /// </summary>
    public static class Proximity
    {
        [DllImport("AWCSensors.dll")]
        static extern IntPtr ProximityInit();
        public static IntPtr Init()
        {
            IntPtr nRet = IntPtr.Zero;
            try
            {
                nRet = ProximityInit();
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool ProximityDeinit(IntPtr pContext);
        public static bool Deinit(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = ProximityDeinit(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool GetProximity(IntPtr pContext, out int nValue);
        public static bool Get(IntPtr pContext, out int nValue)
        {
            bool nRet = false;
            // nValue is set to 0 before the try, so it already holds a value if the call throws,
            // and the empty catch needs no assignment of its own.
            nValue = 0;
            try
            {
                nRet = GetProximity(pContext, out nValue);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern DEVICE_EVENT ProximityWaitForEvent(IntPtr pContext, uint dwTimeout);
        public static DEVICE_EVENT WaitForEvent(IntPtr pContext, uint dwTimeout)
        {
            DEVICE_EVENT nRet = DEVICE_EVENT.event_failed;
            try
            {
                nRet = ProximityWaitForEvent(pContext, dwTimeout);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool ProximityCancelWait(IntPtr pContext);
        public static bool CancelWait(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = ProximityCancelWait(pContext);
            }
            catch
            {
            }
            return nRet;
        }
    }

    /// <summary>
    /// Accelerometer has the widest set here: raw vector, pitch and roll, orientation, sample
    /// period, perspective, and the wait and cancel pair.
    /// </summary>
    public static class Accelerometer
    {
        [DllImport("AWCSensors.dll")]
        static extern IntPtr AccelerometerInit();
        public static IntPtr Init()
        {
            IntPtr nRet = IntPtr.Zero;
            try
            {
                nRet = AccelerometerInit();
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerDeinit(IntPtr pContext);
        public static bool Deinit(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerDeinit(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerGetVector(IntPtr pContext, ref Int32 pX, ref Int32 pY, ref Int32 pZ);
        /// <summary>
        /// The ref parameters carry the caller's values in and the native values out. If the call
        /// throws, the three variables keep whatever they held before.
        /// </summary>
        public static bool GetVector(IntPtr pContext, ref Int32 pX, ref Int32 pY, ref Int32 pZ)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerGetVector(pContext, ref pX, ref pY, ref pZ);
            }
            catch
            {
            }
            return nRet;
        }

        /// <summary>
        /// Two 32-bit floats in sequential layout, filled through a ref parameter, so the caller
        /// must pass an initialized instance.
        /// </summary>
        public struct ACCEL_PITCH_AND_ROLL
        {
            public float pitch;
            public float roll;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerGetPitchAndRoll(IntPtr pContext, ref ACCEL_PITCH_AND_ROLL pCalc);
        /// <summary>
        /// A thrown exception leaves pCalc exactly as the caller passed it and returns false.
        /// </summary>
        public static bool GetPitchAndRoll(IntPtr pContext, ref ACCEL_PITCH_AND_ROLL pCalc)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerGetPitchAndRoll(pContext, ref pCalc);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern Int32 AccelerometerGetOrientation(IntPtr pContext);
        /// <summary>
        /// The int comes straight from native code. -1 is what the caller gets only when the call
        /// throws, because the wrapper starts from that value.
        /// </summary>
        public static Int32 GetOrientation(IntPtr pContext)
        {
            Int32 nRet = -1;
            try
            {
                nRet = AccelerometerGetOrientation(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerSetSamplePeriod(IntPtr pContext, uint milliseconds);
        public static bool SetSamplePeriod(IntPtr pContext, uint milliseconds)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerSetSamplePeriod(pContext, milliseconds);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerGetSamplePeriod(IntPtr pContext, out uint dwMilliseconds);
        /// <summary>
        /// Like Proximity.Get, it pre-sets the out value to 0 so the exception path returns 0
        /// milliseconds with false.
        /// </summary>
        public static bool GetSamplePeriod(IntPtr pContext, out uint dwMilliseconds)
        {
            bool nRet = false;
            dwMilliseconds = 0;
            try
            {
                nRet = AccelerometerGetSamplePeriod(pContext, out dwMilliseconds);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern DEVICE_EVENT AccelerometerWaitForEvent(IntPtr pContext, uint dwTimeout);
        public static DEVICE_EVENT WaitForEvent(IntPtr pContext, uint dwTimeout)
        {
            DEVICE_EVENT nRet = DEVICE_EVENT.event_failed;
            try
            {
                nRet = AccelerometerWaitForEvent(pContext, dwTimeout);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerCancelWait(IntPtr pContext);
        public static bool CancelWait(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerCancelWait(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool AccelerometerSetPerspective(IntPtr pContext, DEVICE_PERSPECTIVE perspective);
        /// <summary>
        /// The perspective is sent as its enum int, 0 to 7, with no check on this side.
        /// </summary>
        public static bool SetPerspective(IntPtr pContext, DEVICE_PERSPECTIVE perspective)
        {
            bool nRet = false;
            try
            {
                nRet = AccelerometerSetPerspective(pContext, perspective);
            }
            catch
            {
            }
            return nRet;
        }
    }

    /// <summary>
    /// Photometer mirrors Proximity member for member, differing only in the native entry points it
    /// calls.
    /// </summary>
    public static class Photometer
    {
        [DllImport("AWCSensors.dll")]
        static extern IntPtr PhotometerInit();
        public static IntPtr Init()
        {
            IntPtr nRet = IntPtr.Zero;
            try
            {
                nRet = PhotometerInit();
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool PhotometerDeinit(IntPtr pContext);
        public static bool Deinit(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                nRet = PhotometerDeinit(pContext);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool GetPhotometer(IntPtr pContext, out int nValue);
        /// <summary>
        /// nValue starts at 0 for the same reason as in Proximity.Get, so a failed load or missing
        /// export yields 0 and false.
        /// </summary>
        public static bool Get(IntPtr pContext, out int nValue)
        {
            bool nRet = false;
            nValue = 0;
            try
            {
                nRet = GetPhotometer(pContext, out nValue);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern DEVICE_EVENT PhotometerWaitForEvent(IntPtr pContext, uint dwTimeout);
        public static DEVICE_EVENT WaitForEvent(IntPtr pContext, uint dwTimeout)
        {
            DEVICE_EVENT nRet = DEVICE_EVENT.event_failed;
            try
            {
                // Returns event_failed if the call throws. A timeout reported by the DLL comes
                // through as event_timeout instead.
                nRet = PhotometerWaitForEvent(pContext, dwTimeout);
            }
            catch
            {
            }
            return nRet;
        }

        [DllImport("AWCSensors.dll")]
        static extern bool PhotometerCancelWait(IntPtr pContext);
        public static bool CancelWait(IntPtr pContext)
        {
            bool nRet = false;
            try
            {
                // The result is false both when native code reports false and when the call
                // throws.
                nRet = PhotometerCancelWait(pContext);
            }
            catch
            {
            }
            return nRet;
        }
    }
}
