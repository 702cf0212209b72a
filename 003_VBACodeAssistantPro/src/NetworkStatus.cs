using System;
using System.Runtime.InteropServices;

internal sealed partial class NetworkStatus
{
    [DllImport("winInet.dll", EntryPoint = "InternetGetConnectedState")]
    private static extern bool InternetGetConnectedState(ref int flags, int reserved);

    internal DateTime GetServerTime()
    {
        return this.GetNetworkTime(new string[]
        {
            StringTable.GetString(523258150),
            StringTable.GetString(523258187)
        });
    }

    public static bool IsConnectedToInternet()
    {
        int flags = 0;
        if (!NetworkStatus.InternetGetConnectedState(ref flags, 0))
        {
            return false;
        }
        if ((flags & 1) != 0)
        {
            return true;
        }
        if ((flags & 2) != 0)
        {
            return true;
        }
        return false;
    }
}
