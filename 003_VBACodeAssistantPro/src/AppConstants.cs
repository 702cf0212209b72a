/*
 * Computes the add-in's folder paths and settings-file path once, when the class is first used,
 * and creates the folders it writes to before any caller can read a path. The static constructor
 * fills every path property. Each property has a private setter, so no other code can change a
 * path afterwards. The GUID and ProgID constants are fixed strings kept beside the paths.
 */
using VBACodeAssistantPro;

internal static class AppConstants
{
    internal const string VBACodeAssistantProGUID = "D0BEB934-243F-4832-9151-F91CC3517E88";

    internal const string VBACodeAssistantProProgID = "VBACodeAssistantPro.Connect";

    internal const string ToolWindowGUID = "5473F60A-B03A-43BD-9695-D0CF94B26D8E";

    internal const string ToolWindowProgID = "VBACodeAssistantPro.ToolWindowHost";

    internal const string TextEditToolWindowGUID = "98AC4FD8-ECC7-4661-B74C-C3EEC78DD0D7";

    internal const string TextEditToolWindowProgID = "VBACodeAssistantPro.TextEditHost";

    private static string _logDirectory;
    private static string _defaultDbDirectory;
    private static string _demoDirectory;
    private static string _iniFullName;
    private static string _appdataDirectory;
    private static string _tempDirectory;
    private static string _appDirectory;
    private static string _libDirectory;

    /// <summary>
    /// The add-in's folders, set once: its data under the user's application-data folder, its
    /// temporary files under the system's temporary folder. Each directory ends in a separator.
    /// </summary>
    static AppConstants()
    {
        // Path.Combine adds no trailing separator, so it is added by hand. Later lines then build
        // child paths by plain concatenation: the data folder, then "Log", then the separator.
        string sep = System.IO.Path.DirectorySeparatorChar.ToString();
        AppdataDirectory = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "VBACodeAssistantPro") + sep;
        logDirectory = AppdataDirectory + "Log" + sep;
        DefaultDbDirectory = AppdataDirectory + "DB" + sep;
        DemoDirectory = AppdataDirectory + "Demo" + sep;
        INIFullName = AppdataDirectory + "VBACodeAssistantPro.ini";
        TempDirectory = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "VBACodeAssistantPro") + sep;
        // Taken from the loaded assembly's file location, so it is the folder holding the add-in
        // DLL, not the host's working directory; lib sits under it.
        AppDirectory = System.IO.Path.GetDirectoryName(typeof(AppConstants).Assembly.Location) + sep;
        LibDirectory = AppDirectory + "lib" + sep;
        // Only these four folders are created. Demo and lib are computed but not created, so code
        // using them must not assume they exist.
        foreach (string directory in new[] { AppdataDirectory, logDirectory, DefaultDbDirectory, TempDirectory })
        {
            // CreateDirectory does nothing for an existing folder. If it throws, the static
            // constructor fails, and every later use of AppConstants raises
            // TypeInitializationException.
            System.IO.Directory.CreateDirectory(directory);
        }
    }

    internal static string logDirectory
    {
        get
        {
            return _logDirectory;
        }
        private set
        {
            _logDirectory = value;
        }
    }

    internal static string DefaultDbDirectory
    {
        get
        {
            return _defaultDbDirectory;
        }
        private set
        {
            _defaultDbDirectory = value;
        }
    }

    internal static string DemoDirectory
    {
        get
        {
            return _demoDirectory;
        }
        private set
        {
            _demoDirectory = value;
        }
    }

    internal static string INIFullName
    {
        get
        {
            return _iniFullName;
        }
        private set
        {
            _iniFullName = value;
        }
    }

    internal static string AppdataDirectory
    {
        get
        {
            return _appdataDirectory;
        }
        private set
        {
            _appdataDirectory = value;
        }
    }

    internal static string TempDirectory
    {
        get
        {
            return _tempDirectory;
        }
        private set
        {
            _tempDirectory = value;
        }
    }

    internal static string AppDirectory
    {
        get
        {
            return _appDirectory;
        }
        private set
        {
            _appDirectory = value;
        }
    }

    internal static string LibDirectory
    {
        get
        {
            return _libDirectory;
        }
        private set
        {
            _libDirectory = value;
        }
    }
}
