/*
 * Fetches the current time from a list of web servers, falling back to the local clock. Each URL
 * is tried in order with a 2-second timeout and no redirects. The first 200 response supplies a
 * header that is parsed and converted to local time. A failure is logged before the next URL is
 * tried, and the result is never earlier than DateTime.Now.
 */
using System;
using System.Net;

internal sealed partial class NetworkStatus
{
    private DateTime GetNetworkTime(string[] urls)
    {
        // Starting from the local time means that an offline machine, or URLs that all fail, yield
        // the local clock.
        DateTime networkTime = DateTime.Now;
        if (IsConnectedToInternet())
        {
            HttpWebRequest request = null;
            try
            {
                for (int index = 0; index < urls.Length; index++)
                {
                    FastLogAsync.Log.Info(string.Format(StringTable.GetString(523258217), index));
                    request = (HttpWebRequest)WebRequest.Create(new Uri(urls[index]));
                    request.AllowWriteStreamBuffering = false;
                    request.AllowAutoRedirect = false;
                    request.UserAgent = StringTable.GetString(523257992);
                    request.Method = StringTable.GetString(523257876);
                    request.Timeout = 2000;
                    try
                    {
                        using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                        {
                            if (response.StatusCode == HttpStatusCode.OK)
                            {
                                // A missing or unparsable header throws here and is handled like a
                                // failed request.
                                networkTime = DateTime.Parse(response.Headers[StringTable.GetString(523257871)]).ToLocalTime();
                                FastLogAsync.Log.Info(string.Format(StringTable.GetString(523257858), index));
                                break;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        FastLogAsync.Log.Info(string.Format(StringTable.GetString(523257889), index, e.Message));
                    }
                    finally
                    {
                        // Each request is aborted after its attempt and request is cleared
                        // unconditionally, so the outer finally normally finds null.
                        if (request != null) request.Abort(); request = null;
                    }
                }
            }
            catch (Exception e)
            {
                _ = e.Message;
            }
            finally
            {
                if (request != null) request.Abort();
            }
        }
        // The later of the two times wins, so a server clock behind the local clock is ignored.
        if (DateTime.Now > networkTime)
        {
            return DateTime.Now;
        }
        return networkTime;
    }
}
