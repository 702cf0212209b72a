/*
 * Holds the add-in's settings: a few plain values kept only in memory, plus many IniSetting
 * objects, each tied to one section and key of the shared SharpConfig configuration. Each
 * IniSetting reads its value while the owning AppSettings is being built. If its key is missing,
 * the default is written and the whole file is saved at once, so a first run fills the INI file
 * one key at a time. Callers get a setting through its accessor, read it with ReadValue or
 * GetValue, and change it with WriteValue, which updates the cached value and saves the file
 * again.
 */
using System;
using System.Management;
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;
using System.Security.Cryptography;
using System.Windows.Forms;
using SharpConfig;

internal sealed class AppSettings
{
    /// <summary>
    /// The first value comes from the string table. It lives only in memory and nothing here writes
    /// it to the INI file.
    /// </summary>
    private string title = StringTable.bir(523271782);

    /// <summary>
    /// GetFontSize returns this same value, so SetRatio changes the size the editing aids read. It
    /// starts at 9.75 and is not persisted.
    /// </summary>
    private float ratio = 9.75f;

    /// <summary>
    /// ToString returns this, so it is the text shown wherever this object is turned into a string.
    /// It stays empty until SetDisplayName is called.
    /// </summary>
    private string displayName = string.Empty;

    private string folder = string.Empty;

    private string host = string.Empty;

    /// <summary>
    /// enabled, visible and active all start true and, like the fields above, live only in memory.
    /// </summary>
    private bool enabled = true;

    private bool visible = true;

    private bool active = true;

    private string label = string.Empty;

    /// <summary>
    /// Each IniSetting loads its value while this initializer runs. So every new AppSettings reads
    /// the INI file once per setting, and writes and saves it for each key that is missing. These
    /// first five settings share one section string.
    /// </summary>
    private AppSettings.IniSetting<bool> autoStart = new AppSettings.IniSetting<bool>(StringTable.bir(523271475), StringTable.bir(523271516), true);

    private AppSettings.IniSetting<bool> showHints = new AppSettings.IniSetting<bool>(StringTable.bir(523271475), StringTable.bir(523239449), true);

    private AppSettings.IniSetting<bool> confirmExit = new AppSettings.IniSetting<bool>(StringTable.bir(523271475), StringTable.bir(523271493), true);

    private AppSettings.IniSetting<bool> debugMode = new AppSettings.IniSetting<bool>(StringTable.bir(523271475), StringTable.bir(523271536), false);

    private AppSettings.IniSetting<bool> compactView = new AppSettings.IniSetting<bool>(StringTable.bir(523271475), StringTable.bir(523271523), true);

    /// <summary>
    /// From here on, every setting uses the second section string; the key strings still come from
    /// the string table.
    /// </summary>
    private AppSettings.IniSetting<bool> useProxy = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523240388), true);

    private AppSettings.IniSetting<bool> logEvents = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271355), true);

    private AppSettings.IniSetting<bool> trackUsage = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523240216), true);

    private AppSettings.IniSetting<bool> checkUpdates = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271390), true);

    private AppSettings.IniSetting<bool> roundCorners = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271371), false);

    private AppSettings.IniSetting<bool> playSounds = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271418), false);

    private AppSettings.IniSetting<bool> showGrid = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271407), false);

    private AppSettings.IniSetting<bool> snapToGrid = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523240176), false);

    private AppSettings.IniSetting<bool> lockLayout = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523241357), false);

    private AppSettings.IniSetting<bool> remember = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271196), true);

    private AppSettings.IniSetting<bool> dimBackground = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523240871), false);

    private AppSettings.IniSetting<bool> allowDrop = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523240810), true);

    private AppSettings.IniSetting<bool> autoSave = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271183), true);

    private AppSettings.IniSetting<bool> showToolbar = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271224), true);

    private AppSettings.IniSetting<bool> showStatus = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271207), true);

    private AppSettings.IniSetting<bool> showTooltips = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271246), true);

    private AppSettings.IniSetting<bool> hideOnMinimize = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523271287), false);

    private AppSettings.IniSetting<bool> wrapText = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523269020), true);

    private AppSettings.IniSetting<bool> spellCheck = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523239926), true);

    private AppSettings.IniSetting<bool> highlightSyntax = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523269001), true);

    private AppSettings.IniSetting<bool> lineNumbers = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523269050), true);

    private AppSettings.IniSetting<bool> animate = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523269033), false);

    /// <summary>
    /// IniSetting has no int constructor, so the int default binds to the float overload. 10
    /// becomes 10f, a missing key is stored as a float, and ReadValue converts back to int,
    /// rounding as Convert.ToInt32 does (10.6 in the file reads as 11).
    /// </summary>
    private AppSettings.IniSetting<int> retryCount = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523240950), 10);

    private AppSettings.IniSetting<int> batchSize = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523240655), 10);

    private AppSettings.IniSetting<bool> verbose = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), StringTable.bir(523269070), false);

    /// <summary>
    /// A string setting whose default comes from the string table; the string constructor also
    /// keeps that default in defaultText.
    /// </summary>
    private AppSettings.IniSetting<string> theme = new AppSettings.IniSetting<string>(StringTable.bir(523271304), StringTable.bir(523269119), StringTable.bir(523241414));

    /// <summary>
    /// Like retryCount, this goes through the float constructor: a first run stores 800 as a float,
    /// and ReadValue hands back 800 as an int.
    /// </summary>
    private AppSettings.IniSetting<int> windowWidth = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523269102), 800);

    private AppSettings.IniSetting<int> windowHeight = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523268891), 500);

    private AppSettings.IniSetting<int> minWidth = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523268864), 500);

    private AppSettings.IniSetting<int> minHeight = new AppSettings.IniSetting<int>(StringTable.bir(523271304), StringTable.bir(523268909), 300);

    /// <summary>
    /// Its default is empty, so on a first run LoadString stores an empty value under this key.
    /// </summary>
    private AppSettings.IniSetting<string> locale = new AppSettings.IniSetting<string>(StringTable.bir(523271304), StringTable.bir(523268950), string.Empty);

    /// <summary>
    /// Shared by every IniSetting of every AppSettings instance. The runtime sets it before its
    /// first read, which comes from the instance initializers above.
    /// </summary>
    private static SharpConfig.Configuration config = AppContext.IniConfig;

    internal string GetTitle()
    {
        return this.title;
    }

    internal void SetTitle(string b)
    {
        this.title = b;
    }

    internal float GetRatio()
    {
        return this.ratio;
    }

    internal void SetRatio(float b)
    {
        this.ratio = b;
    }

    internal string GetDisplayName()
    {
        return this.displayName;
    }

    internal void SetDisplayName(string b)
    {
        this.displayName = b;
    }

    internal string GetFolder()
    {
        return this.folder;
    }

    internal void SetFolder(string b)
    {
        this.folder = b;
    }

    internal string GetHost()
    {
        return this.host;
    }

    internal void SetHost(string b)
    {
        this.host = b;
    }

    internal bool GetEnabled()
    {
        return this.enabled;
    }

    internal void SetEnabled(bool b)
    {
        this.enabled = b;
    }

    internal bool GetVisible()
    {
        return this.visible;
    }

    internal void SetVisible(bool b)
    {
        this.visible = b;
    }

    internal bool GetActive()
    {
        return this.active;
    }

    internal void SetActive(bool b)
    {
        this.active = b;
    }

    internal string GetLabel()
    {
        return this.label;
    }

    internal void SetLabel(string b)
    {
        this.label = b;
    }

    /// <summary>
    /// The setters for IniSetting fields only swap the object. Nothing is written to the INI file
    /// until WriteValue runs on the new object, and the new object may point at a different section
    /// or key than the old one.
    /// </summary>
    internal AppSettings.IniSetting<bool> GetAutoStart()
    {
        return this.autoStart;
    }

    internal void SetAutoStart(AppSettings.IniSetting<bool> b)
    {
        this.autoStart = b;
    }

    internal AppSettings.IniSetting<bool> GetShowHints()
    {
        return this.showHints;
    }

    internal void SetShowHints(AppSettings.IniSetting<bool> b)
    {
        this.showHints = b;
    }

    internal AppSettings.IniSetting<bool> GetConfirmExit()
    {
        return this.confirmExit;
    }

    internal void SetConfirmExit(AppSettings.IniSetting<bool> b)
    {
        this.confirmExit = b;
    }

    internal AppSettings.IniSetting<bool> GetDebugMode()
    {
        return this.debugMode;
    }

    internal void SetDebugMode(AppSettings.IniSetting<bool> b)
    {
        this.debugMode = b;
    }

    internal AppSettings.IniSetting<bool> GetCompactView()
    {
        return this.compactView;
    }

    internal void SetCompactView(AppSettings.IniSetting<bool> b)
    {
        this.compactView = b;
    }

    internal AppSettings.IniSetting<bool> GetUseProxy()
    {
        return this.useProxy;
    }

    internal void SetUseProxy(AppSettings.IniSetting<bool> b)
    {
        this.useProxy = b;
    }

    internal AppSettings.IniSetting<bool> GetLogEvents()
    {
        return this.logEvents;
    }

    internal void SetLogEvents(AppSettings.IniSetting<bool> b)
    {
        this.logEvents = b;
    }

    internal AppSettings.IniSetting<bool> GetTrackUsage()
    {
        return this.trackUsage;
    }

    internal void SetTrackUsage(AppSettings.IniSetting<bool> b)
    {
        this.trackUsage = b;
    }

    internal AppSettings.IniSetting<bool> GetCheckUpdates()
    {
        return this.checkUpdates;
    }

    internal void SetCheckUpdates(AppSettings.IniSetting<bool> b)
    {
        this.checkUpdates = b;
    }

    internal AppSettings.IniSetting<bool> GetRoundCorners()
    {
        return this.roundCorners;
    }

    internal void SetRoundCorners(AppSettings.IniSetting<bool> b)
    {
        this.roundCorners = b;
    }

    internal AppSettings.IniSetting<bool> GetPlaySounds()
    {
        return this.playSounds;
    }

    internal void SetPlaySounds(AppSettings.IniSetting<bool> b)
    {
        this.playSounds = b;
    }

    internal AppSettings.IniSetting<bool> GetShowGrid()
    {
        return this.showGrid;
    }

    internal void SetShowGrid(AppSettings.IniSetting<bool> b)
    {
        this.showGrid = b;
    }

    internal AppSettings.IniSetting<bool> GetSnapToGrid()
    {
        return this.snapToGrid;
    }

    internal void SetSnapToGrid(AppSettings.IniSetting<bool> b)
    {
        this.snapToGrid = b;
    }

    internal AppSettings.IniSetting<bool> GetLockLayout()
    {
        return this.lockLayout;
    }

    internal void SetLockLayout(AppSettings.IniSetting<bool> b)
    {
        this.lockLayout = b;
    }

    internal AppSettings.IniSetting<bool> GetRemember()
    {
        return this.remember;
    }

    internal void SetRemember(AppSettings.IniSetting<bool> b)
    {
        this.remember = b;
    }

    internal AppSettings.IniSetting<bool> GetDimBackground()
    {
        return this.dimBackground;
    }

    internal void SetDimBackground(AppSettings.IniSetting<bool> b)
    {
        this.dimBackground = b;
    }

    internal AppSettings.IniSetting<bool> GetAllowDrop()
    {
        return this.allowDrop;
    }

    internal void SetAllowDrop(AppSettings.IniSetting<bool> b)
    {
        this.allowDrop = b;
    }

    internal AppSettings.IniSetting<bool> GetAutoSave()
    {
        return this.autoSave;
    }

    internal void SetAutoSave(AppSettings.IniSetting<bool> b)
    {
        this.autoSave = b;
    }

    internal AppSettings.IniSetting<bool> GetShowToolbar()
    {
        return this.showToolbar;
    }

    internal void SetShowToolbar(AppSettings.IniSetting<bool> b)
    {
        this.showToolbar = b;
    }

    internal AppSettings.IniSetting<bool> GetShowStatus()
    {
        return this.showStatus;
    }

    internal void SetShowStatus(AppSettings.IniSetting<bool> b)
    {
        this.showStatus = b;
    }

    internal AppSettings.IniSetting<bool> GetShowTooltips()
    {
        return this.showTooltips;
    }

    internal void SetShowTooltips(AppSettings.IniSetting<bool> b)
    {
        this.showTooltips = b;
    }

    internal AppSettings.IniSetting<bool> GetHideOnMinimize()
    {
        return this.hideOnMinimize;
    }

    internal void SetHideOnMinimize(AppSettings.IniSetting<bool> b)
    {
        this.hideOnMinimize = b;
    }

    internal AppSettings.IniSetting<bool> GetWrapText()
    {
        return this.wrapText;
    }

    internal void SetWrapText(AppSettings.IniSetting<bool> b)
    {
        this.wrapText = b;
    }

    internal AppSettings.IniSetting<bool> GetSpellCheck()
    {
        return this.spellCheck;
    }

    internal void SetSpellCheck(AppSettings.IniSetting<bool> b)
    {
        this.spellCheck = b;
    }

    internal AppSettings.IniSetting<bool> GetHighlightSyntax()
    {
        return this.highlightSyntax;
    }

    internal void SetHighlightSyntax(AppSettings.IniSetting<bool> b)
    {
        this.highlightSyntax = b;
    }

    internal AppSettings.IniSetting<bool> GetLineNumbers()
    {
        return this.lineNumbers;
    }

    internal void SetLineNumbers(AppSettings.IniSetting<bool> b)
    {
        this.lineNumbers = b;
    }

    internal AppSettings.IniSetting<bool> GetAnimate()
    {
        return this.animate;
    }

    internal void SetAnimate(AppSettings.IniSetting<bool> b)
    {
        this.animate = b;
    }

    internal AppSettings.IniSetting<int> GetRetryCount()
    {
        return this.retryCount;
    }

    internal void SetRetryCount(AppSettings.IniSetting<int> b)
    {
        this.retryCount = b;
    }

    internal AppSettings.IniSetting<int> GetBatchSize()
    {
        return this.batchSize;
    }

    internal void SetBatchSize(AppSettings.IniSetting<int> b)
    {
        this.batchSize = b;
    }

    internal AppSettings.IniSetting<bool> GetVerbose()
    {
        return this.verbose;
    }

    internal void SetVerbose(AppSettings.IniSetting<bool> b)
    {
        this.verbose = b;
    }

    internal AppSettings.IniSetting<string> GetTheme()
    {
        return this.theme;
    }

    internal void SetTheme(AppSettings.IniSetting<string> b)
    {
        this.theme = b;
    }

    internal AppSettings.IniSetting<int> GetWindowWidth()
    {
        return this.windowWidth;
    }

    internal void SetWindowWidth(AppSettings.IniSetting<int> b)
    {
        this.windowWidth = b;
    }

    internal AppSettings.IniSetting<int> GetWindowHeight()
    {
        return this.windowHeight;
    }

    internal void SetWindowHeight(AppSettings.IniSetting<int> b)
    {
        this.windowHeight = b;
    }

    internal AppSettings.IniSetting<int> GetMinWidth()
    {
        return this.minWidth;
    }

    internal void SetMinWidth(AppSettings.IniSetting<int> b)
    {
        this.minWidth = b;
    }

    internal AppSettings.IniSetting<int> GetMinHeight()
    {
        return this.minHeight;
    }

    internal void SetMinHeight(AppSettings.IniSetting<int> b)
    {
        this.minHeight = b;
    }

    internal AppSettings.IniSetting<string> GetLocale()
    {
        return this.locale;
    }

    internal void SetLocale(AppSettings.IniSetting<string> b)
    {
        this.locale = b;
    }

    /// <summary>
    /// Unlike the settings above, these keys are literal strings in the second section. Their
    /// defaults are still written to the file on first run if missing.
    /// </summary>
    private AppSettings.IniSetting<bool> convertChinesePunctuation = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "ConvertChinesePunctuation", true);

    private AppSettings.IniSetting<bool> autoCloseQuotes = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "AutoCloseQuotes", true);

    private AppSettings.IniSetting<bool> autoCloseParentheses = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "AutoCloseParentheses", true);

    private AppSettings.IniSetting<bool> autoCloseBrackets = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "AutoCloseBrackets", true);

    private AppSettings.IniSetting<bool> autoLineContinuation = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "AutoLineContinuation", true);

    private AppSettings.IniSetting<bool> spaceTriggersPanel = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "SpaceTriggersPanel", true);

    private AppSettings.IniSetting<bool> smartTab = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "SmartTab", true);

    private AppSettings.IniSetting<bool> wholeLineCopyCut = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "WholeLineCopyCut", true);

    /// <summary>
    /// Key strings are used exactly as written. Renaming one makes the next load treat it as
    /// missing and write its default, and the value stored under the old key is then never read.
    /// </summary>
    private AppSettings.IniSetting<bool> topMostShortcut = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "yq", true);

    private AppSettings.IniSetting<bool> ctrlTildeSwitch = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "coi", true);

    private AppSettings.IniSetting<bool> refreshManagerShortcut = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "xw", true);

    private AppSettings.IniSetting<bool> tildeShowsPanel = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "coe", true);

    /// <summary>
    /// In this group, only enterShowsPanel defaults to false.
    /// </summary>
    private AppSettings.IniSetting<bool> enterShowsPanel = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "coo", false);

    private AppSettings.IniSetting<bool> tabShortcuts = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "xy", true);

    private AppSettings.IniSetting<bool> attachKeyboardHook = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "yp", true);

    private AppSettings.IniSetting<bool> updateCheck = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "xz", true);

    private AppSettings.IniSetting<bool> reformatAfterReplace = new AppSettings.IniSetting<bool>(StringTable.bir(523271304), "cod", true);

    // The accessors under the names the add-in's editing aids call them by.
    internal AppSettings.IniSetting<bool> ShowLineNumbers() => this.lineNumbers;

    /// <summary>
    /// Hands out the showHints object itself, so a write through either name changes the same
    /// stored key.
    /// </summary>
    internal AppSettings.IniSetting<bool> ShowDetail() => this.showHints;

    /// <summary>
    /// Returns the theme setting object, so the font name and theme share one key and one cached
    /// value.
    /// </summary>
    internal AppSettings.IniSetting<string> EditorFont() => this.theme;

    /// <summary>
    /// Returns this same instance, so values read through it are the same objects held here.
    /// </summary>
    internal AppSettings GetEditorConfig() => this;

    /// <summary>
    /// The font size is the ratio field: 9.75 unless SetRatio has changed it.
    /// </summary>
    internal float GetFontSize() => this.GetRatio();

    internal AppSettings.IniSetting<bool> ConvertChinesePunctuation() => this.convertChinesePunctuation;

    internal AppSettings.IniSetting<bool> AutoCloseQuotes() => this.autoCloseQuotes;

    internal AppSettings.IniSetting<bool> AutoCloseParentheses() => this.autoCloseParentheses;

    internal AppSettings.IniSetting<bool> AutoCloseBrackets() => this.autoCloseBrackets;

    internal AppSettings.IniSetting<bool> AutoLineContinuation() => this.autoLineContinuation;

    internal AppSettings.IniSetting<bool> SpaceTriggersPanel() => this.spaceTriggersPanel;

    internal AppSettings.IniSetting<bool> SmartTab() => this.smartTab;

    internal AppSettings.IniSetting<bool> WholeLineCopyCut() => this.wholeLineCopyCut;

    internal AppSettings.IniSetting<bool> TopMostShortcut() => this.topMostShortcut;

    internal AppSettings.IniSetting<bool> CtrlTildeSwitch() => this.ctrlTildeSwitch;

    internal AppSettings.IniSetting<bool> RefreshManagerShortcut() => this.refreshManagerShortcut;

    internal AppSettings.IniSetting<bool> TildeShowsPanel() => this.tildeShowsPanel;

    internal AppSettings.IniSetting<bool> EnterShowsPanel() => this.enterShowsPanel;

    internal AppSettings.IniSetting<bool> TabShortcuts() => this.tabShortcuts;

    internal AppSettings.IniSetting<bool> AttachKeyboardHook() => this.attachKeyboardHook;

    internal AppSettings.IniSetting<bool> UpdateCheck() => this.updateCheck;

    /// <summary>
    /// Unlike the other accessors, this returns the current bool rather than the setting object, so
    /// callers cannot write through it.
    /// </summary>
    internal bool ReformatAfterReplace() => this.reformatAfterReplace.ReadValue();

    public override string ToString()
    {
        return this.GetDisplayName();
    }

    /// <summary>
    /// One persisted value: the section and key it lives under, the last value read or written, and
    /// a file save after each change. T0 is the type callers read it as. The constructor overload,
    /// chosen by the default's type, decides how the file is read, so T0 and the stored kind can
    /// differ, as with the int settings.
    /// </summary>
    internal sealed class IniSetting<T0>
    {
        private string section;

        private string key;

        /// <summary>
        /// The cached value, boxed. ReadValue converts it to T0 on every call instead of reading
        /// the file again, so edits made to the INI file outside this object are not seen.
        /// </summary>
        private object value;

        /// <summary>
        /// Set only by the string constructor; the bool and float constructors leave it null.
        /// </summary>
        private object defaultText;

        private Type valueType;

        internal IniSetting(string b, string e, string m)
        {
            this.valueType = typeof(string);
            // Section and key must be set before loading, because each Load method looks them up
            // in the configuration.
            this.SetLocation(b, e);
            this.defaultText = m;
            this.value = this.LoadString(m);
        }

        internal IniSetting(string b, string e, bool m)
        {
            this.valueType = typeof(bool);
            this.SetLocation(b, e);
            this.value = this.LoadBool(m);
        }

        /// <summary>
        /// Also chosen for IniSetting&lt;int&gt; fields, because an int default converts implicitly
        /// to float but not to bool or string.
        /// </summary>
        internal IniSetting(string b, string e, float m)
        {
            this.valueType = typeof(float);
            this.SetLocation(b, e);
            this.value = this.LoadFloat(m);
        }

        /// <summary>
        /// Convert.ChangeType turns the cached value into T0 on each call. A float cached for an
        /// int setting rounds to the nearest int, and a value that cannot be converted throws
        /// instead of falling back to the default.
        /// </summary>
        internal T0 ReadValue()
        {
            return (T0)((object)Convert.ChangeType(this.value, typeof(T0)));
        }

        internal T0 GetValue() => this.ReadValue();

        /// <summary>
        /// Uses Convert.ToBoolean on the cached value: a bool passes through, a nonzero float is
        /// true, and a string must parse as true or false or it throws FormatException.
        /// </summary>
        internal bool IsEnabled() => Convert.ToBoolean(this.value);

        /// <summary>
        /// Works only when T0 is bool. For any other T0 the unboxing cast throws
        /// InvalidCastException before anything is cached or written.
        /// </summary>
        internal void SetEnabled(bool b) => this.WriteValue((T0)(object)b);

        /// <summary>
        /// Caches the value first, then saves it according to its runtime type. A null string is
        /// cached but matches no branch, so the file keeps its previous value while ReadValue
        /// returns null.
        /// </summary>
        internal void WriteValue(T0 b)
        {
            this.value = b;
            if (this.value is string)
            {
                this.SaveString((string)this.value);
                return;
            }
            if (this.value is bool)
            {
                this.SaveBool((bool)this.value);
                return;
            }
            if (this.value is float)
            {
                this.SaveFloat((float)this.value);
                return;
            }
            // Int values are saved through IntValue, so an int setting first stored as a float is
            // written as an integer from its first write onward.
            if (this.value is int)
            {
                this.SaveInt((int)this.value);
            }
        }

        private void SetLocation(string b, string e)
        {
            this.section = b;
            this.key = e;
        }

        /// <summary>
        /// On a missing key, the default is stored, the file is saved, and the default is returned.
        /// On a present key that cannot be read, the default is returned and the file is left as it
        /// is.
        /// </summary>
        private string LoadString(string b)
        {
            if (!AppSettings.config.Contains(this.section, this.key))
            {
                AppSettings.config[this.section][this.key].StringValue = b;
                AppSettings.config.SaveToFile(AppConstants.INIFullName);
                return b;
            }
            string result;
            try
            {
                result = AppSettings.config[this.section][this.key].StringValue;
            }
            catch (Exception)
            {
                result = b;
            }
            return result;
        }

        /// <summary>
        /// Same flow as LoadString. A stored value that does not parse as a boolean yields the
        /// default without changing the file.
        /// </summary>
        private bool LoadBool(bool b)
        {
            if (!AppSettings.config.Contains(this.section, this.key))
            {
                AppSettings.config[this.section][this.key].BoolValue = b;
                AppSettings.config.SaveToFile(AppConstants.INIFullName);
                return b;
            }
            bool result;
            try
            {
                result = AppSettings.config[this.section][this.key].BoolValue;
            }
            catch (Exception)
            {
                result = b;
            }
            return result;
        }

        /// <summary>
        /// Also serves the int settings, whose defaults widen to float on the way in. The file then
        /// holds a float until WriteValue saves an int.
        /// </summary>
        private float LoadFloat(float b)
        {
            if (!AppSettings.config.Contains(this.section, this.key))
            {
                AppSettings.config[this.section][this.key].FloatValue = b;
                AppSettings.config.SaveToFile(AppConstants.INIFullName);
                return b;
            }
            float result;
            try
            {
                result = AppSettings.config[this.section][this.key].FloatValue;
            }
            catch (Exception)
            {
                result = b;
            }
            return result;
        }

        /// <summary>
        /// Each save writes the whole shared configuration to AppConstants.INIFullName, including
        /// every other setting's current value, not just this key.
        /// </summary>
        private void SaveString(string b)
        {
            AppSettings.config[this.section][this.key].StringValue = b;
            AppSettings.config.SaveToFile(AppConstants.INIFullName);
        }

        private void SaveBool(bool b)
        {
            AppSettings.config[this.section][this.key].BoolValue = b;
            AppSettings.config.SaveToFile(AppConstants.INIFullName);
        }

        private void SaveFloat(float b)
        {
            AppSettings.config[this.section][this.key].FloatValue = b;
            AppSettings.config.SaveToFile(AppConstants.INIFullName);
        }

        private void SaveInt(int b)
        {
            AppSettings.config[this.section][this.key].IntValue = b;
            AppSettings.config.SaveToFile(AppConstants.INIFullName);
        }
    }
}
