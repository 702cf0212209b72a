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
