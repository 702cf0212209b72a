/*
 * Checks a remote server for a newer version of the add-in and offers to open the download page.
 * FetchText waits up to two seconds and returns the response body as ASCII text, or an empty
 * string on any failure. IsUpdateAvailable stores the reply in latestVersionInfo, which both
 * prompts show, and rewrites updateUrl. RunStartupCheck also fetches a second text, and when that
 * text contains a marker it shows a message and shuts the add-in down.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using VBACodeAssistantPro;

internal static class UpdateChecker
{
	internal static string updateUrl = StringTable.bir(523243567) + Assembly.GetExecutingAssembly().GetName().Version;

	internal static string downloadPage = StringTable.bir(523245462);

	private static string currentVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

	internal static string latestVersionInfo = string.Empty;

	internal static string GetCurrentVersion()
	{
		return currentVersion;
	}

	internal static void SetCurrentVersion(string version)
	{
		currentVersion = version;
	}

	internal static bool IsUpdateAvailable()
	{
		LicenseManager.GetInstance().Commit();
		latestVersionInfo = FetchText(StringTable.bir(523245476));
		// An empty reply means no update. FetchText also returns an empty reply on any failure.
		if (!(latestVersionInfo != string.Empty))
		{
			return false;
		}
		// The first space-separated token is the server's version; its parts, between the
		// separators, are compared in order with this assembly's, and a token that is not a
		// version throws to the caller.
		string text = latestVersionInfo.Split(new char[1] { ' ' })[0];
		Version num = new Version(text.Replace(StringTable.bir(523254862), "."));
		// If the local version is equal or newer, nothing changes, and updateUrl keeps its earlier
		// value.
		if (Assembly.GetExecutingAssembly().GetName().Version >= num)
		{
			return false;
		}
		updateUrl = StringTable.bir(523245555) + Assembly.GetExecutingAssembly().GetName().Version.ToString() + StringTable.bir(523245324) + text + StringTable.bir(523245369);
		return true;
	}

	internal static string FetchText(string url)
	{
		HttpWebRequest httpWebRequest = null;
		string empty = string.Empty;
		try
		{
			// If creating the request fails, httpWebRequest stays null. The second try then
			// catches the NullReferenceException, and the result is empty.
			httpWebRequest = (HttpWebRequest)WebRequest.Create(url);
			// The timeout is in milliseconds, so a server that does not answer delays the caller
			// by up to two seconds for each fetch.
			httpWebRequest.Timeout = 2000;
			httpWebRequest.Method = StringTable.bir(523245402);
			httpWebRequest.ContentType = StringTable.bir(523245388);
		}
		catch (Exception)
		{
		}
		try
		{
			HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse();
			StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream(), Encoding.ASCII);
			empty = streamReader.ReadToEnd();
			streamReader.Close();
			httpWebResponse.Close();
		}
		catch (Exception)
		{
		}
		return empty;
	}

	internal static string FromBase64Text(string text)
	{
		Encoding uTF = Encoding.UTF8;
		string s = text;
		// Throws FormatException when the text is not valid Base64.
		return uTF.GetString(Convert.FromBase64String(s));
	}

	internal static void RunStartupCheck()
	{
		// Without a connection, neither the remote check nor the update prompt runs.
		if (!NetworkStatus.IsConnectedToInternet())
		{
			return;
		}
		if (FetchText(StringTable.bir(523245412)).Contains(StringTable.bir(523249494)))
		{
			MessageBox.Show(FromBase64Text(StringTable.bir(523245261)));
			try
			{
				// Shutdown failures are ignored, and the update prompt below still runs
				// afterwards.
				Connect.instance.DisposeVBEAddin();
				Connect.instance.RunShutdownCallback();
			}
			catch (Exception)
			{
			}
		}
		PromptUpdateOnStartup();
	}

	private static void PromptUpdateOnStartup()
	{
		// IsUpdateAvailable is evaluated first, so the server is queried even when the
		// update-check setting is off. The setting only decides whether the dialog appears.
		if (IsUpdateAvailable() && AppContext.GetInstance().Settings.UpdateCheck().IsEnabled() && MessageBox.Show(StringTable.bir(523245092) + Environment.NewLine + latestVersionInfo, StringTable.bir(523245121), MessageBoxButtons.YesNo) == DialogResult.Yes)
		{
			Process.Start(downloadPage);
		}
	}

	/// <summary>
	/// Unlike the startup prompt, this ignores the setting and tells the user when no update is
	/// found.
	/// </summary>
	internal static void CheckAndPromptUpdate()
	{
		if (IsUpdateAvailable())
		{
			if (MessageBox.Show(StringTable.bir(523245092) + Environment.NewLine + latestVersionInfo, StringTable.bir(523245121), MessageBoxButtons.YesNo) == DialogResult.Yes)
			{
				Process.Start(downloadPage);
			}
		}
		else
		{
			MessageBox.Show(StringTable.bir(523245168));
		}
	}
}
