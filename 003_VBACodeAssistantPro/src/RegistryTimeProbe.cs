using Microsoft.Win32;
using System;

internal sealed class RegistryTimeProbe
{
    private static DateTime latestKnownDate = DateTime.MinValue;

    private static bool updating;

    /// <summary>The latest date seen; reading it first takes the clock and the registry's dates in.</summary>
    internal static DateTime LatestKnownDate
    {
        get
        {
            if (!updating)
            {
                updating = true;
                try
                {
                    new RegistryTimeProbe().UpdateLatestDate(latestKnownDate);
                }
                finally
                {
                    updating = false;
                }
            }
            return latestKnownDate;
        }
        set
        {
            latestKnownDate = value;
        }
    }

    internal void UpdateLatestDate(DateTime date)
    {
        if (DateTime.Now > date)
        {
            date = DateTime.Now;
        }
        try
        {
            RegistryKey registryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, string.Empty).OpenSubKey(StringTable.GetString(523267252), false);
            if (registryKey != null)
            {
                byte[] array = (byte[])registryKey.GetValue(StringTable.GetString(523267275));
                if (array != null)
                {
                    DateTime dateTime = DateTime.FromFileTime((long)BitConverter.ToUInt64(array, 0));
                    if (dateTime > date)
                    {
                        date = dateTime;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _ = ex.Message;
        }
        try
        {
            RegistryKey registryKey2 = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, string.Empty).OpenSubKey(StringTable.GetString(523267318));
            if (registryKey2 != null)
            {
                string[] subKeyNames = registryKey2.GetSubKeyNames();
                for (int i = 0; i < subKeyNames.Length; i++)
                {
                    string name = subKeyNames[i];
                    RegistryKey registryKey3 = registryKey2.OpenSubKey(name, false);
                    if (registryKey3 != null)
                    {
                        registryKey3.GetValueNames();
                        byte[] rawDate = (byte[])registryKey3.GetValue(StringTable.GetString(523267118));
                        int year = (int)BitConverter.ToInt16(rawDate, 0);
                        int month = (int)BitConverter.ToInt16(rawDate, 2);
                        int day = (int)BitConverter.ToInt16(rawDate, 4);
                        int hour = (int)BitConverter.ToInt16(rawDate, 6);
                        int minute = (int)BitConverter.ToInt16(rawDate, 8);
                        int second = (int)BitConverter.ToInt16(rawDate, 10);
                        DateTime dateTime3 = new DateTime(year, month, day, hour, minute, second);
                        if (dateTime3 > date)
                        {
                            date = dateTime3;
                        }
                    }
                }
            }
        }
        catch (Exception ex2)
        {
            _ = ex2.Message;
        }
        if (RegistryTimeProbe.LatestKnownDate < date)
        {
            RegistryTimeProbe.LatestKnownDate = date;
        }
    }
}
