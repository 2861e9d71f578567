// Stand-in for the Windows Mobile SDK's Microsoft.WindowsMobile.Status (only a device reaches the real one).
// Just the members pelritoUtilsMobile.vb calls; off a device the phone reads as off, with no signal.
namespace Microsoft.WindowsMobile.Status
{
    public enum SystemProperty { PhoneRadio, PhoneCellular, PhoneNetworkSignalLevel }

    public static class SystemState
    {
        public static object GetValue(SystemProperty property)
        {
            return 0;
        }
    }
}
