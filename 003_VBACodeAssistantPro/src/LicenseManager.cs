/*
 * Keeps per-user license and trial state in a single process-wide instance: the static constructor
 * runs a resource-backed routine and then builds that instance, whose constructor has
 * InitializeFields write back the install date, machine code and several registry value names
 * before Load is handed the object. Most operations, including Save, Commit, Refresh, serial
 * handling and the generic integer settings, pass this instance and their arguments to
 * AppResources.GetEditor() together with the resource stream and a tag string, and cast whatever
 * comes back. The trial and launch counters are read and written directly instead, as strings
 * encrypted with encryptionKey under a current-user registry subkey named by subKeyName.
 */
using System;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Data;
using System.Security;
using Microsoft.Win32;

internal sealed partial class LicenseManager
    {
        /// <summary>
        /// Created in the static constructor after the resource-backed startup call, and returned
        /// unchanged by every GetInstance call.
        /// </summary>
        private static readonly LicenseManager instance;

        private string registrationKey;

        private System.DateTime installDate;

        private string userName;

        private ShortcutHandler.Edition licenseInfo;

        /// <summary>
        /// AES key used by AesStringCipher for every counter read and write; it is static, so all
        /// counter access shares it.
        /// </summary>
        internal static string encryptionKey;

        internal static System.DateTime lastCheckDate;

        internal static eq.er defaultProvider;

        private string machineCode;

        private bool isTrial;

        private bool isChecked;

        internal static bool isLoaded;

        /// <summary>
        /// Name of the subkey opened beneath the fixed current-user path for counter storage;
        /// PathSettings.RegistryPath copies it when that nested class first initializes.
        /// </summary>
        private string subKeyName;

        private string spareValueName;

        /// <summary>
        /// The trial, launch, interval and delay value names are among the fields InitializeFields
        /// writes back during construction.
        /// </summary>
        private string trialCountValueName;

        private string launchCountValueName;

        private string intervalValueName;

        private string dataPathValueName;

        private string limitValueName;

        private string thresholdValueName;

        private string delayValueName;

        /// <summary>
        /// InitializeFields runs first, so the install date, machine code and value names it writes
        /// back are already set when Load receives this instance.
        /// </summary>
        private LicenseManager()
        {
            InitializeFields(ref installDate, ref machineCode, ref trialCountValueName, ref launchCountValueName, ref intervalValueName, ref delayValueName);
            Load();
        }

        /// <summary>
        /// Runs once, before the first use of any static member; if either step throws, the type
        /// fails to initialize and every later access to it throws TypeInitializationException.
        /// </summary>
        static LicenseManager()
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "05YTFC2%E!", null);
            instance = new LicenseManager();
        }

        internal static LicenseManager GetInstance()
        {
            return instance;
        }

        internal string GetRegistrationKey()
        {
            return registrationKey;
        }

        private void SetRegistrationKey(string b)
        {
            registrationKey = b;
        }

        internal System.DateTime GetInstallDate()
        {
            return installDate;
        }

        private void SetInstallDate(System.DateTime b)
        {
            installDate = b;
        }

        internal string GetUserName()
        {
            return userName;
        }

        private void SetUserName(string b)
        {
            userName = b;
        }

        internal ShortcutHandler.Edition GetLicenseInfo()
        {
            return licenseInfo;
        }

        private void SetLicenseInfo(ShortcutHandler.Edition b)
        {
            licenseInfo = b;
        }

        /// <summary>
        /// Passes this instance and the serial string as a two-element argument array instead of
        /// storing the string in a field here.
        /// </summary>
        internal void SetSerialNumber(string b)
        {
            object[] array = new object[2];
            array[0] = this;
            array[1] = b;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "rbZOkBk_=!", array);
        }

        internal bool IsTrial()
        {
            return isTrial;
        }

        private void SetIsTrial(bool b)
        {
            isTrial = b;
        }

        internal void Refresh()
        {
            object[] array = new object[1];
            array[0] = this;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "<GcVlC2%G-", array);
        }

        internal void RecordDate(System.DateTime b)
        {
            object[] array = new object[2];
            array[0] = this;
            array[1] = b;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "q/(\"fBk_;q", array);
        }

        internal static void Validate()
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), ".W''AC2%Dp", null);
        }

        internal static void Verify()
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), ".rB0BC2%Eo", null);
        }

        /// <summary>
        /// Casts the returned object to string, so a null result passes through and any non-string
        /// result throws InvalidCastException.
        /// </summary>
        private static string GetMachineCode()
        {
            return (string)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "c#%?:Bk_=r", null);
        }

        internal void Save()
        {
            object[] array = new object[1];
            array[0] = this;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "=)DhnC2%Eq", array);
        }

        internal static string DecodeValue(string b)
        {
            object[] array = new object[1];
            array[0] = b;
            return (string)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "`GKL2Bk_<5", array);
        }

        internal string GetSerialNumber()
        {
            object[] array = new object[1];
            array[0] = this;
            return (string)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "ib`ROBk_>^", array);
        }

        internal void Commit()
        {
            object[] array = new object[1];
            array[0] = this;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "/T#BDC2%Fj", array);
        }

        /// <summary>
        /// Opens the fixed path and then subKeyName for writing; if either key is missing,
        /// OpenSubKey returns null and the chained call throws NullReferenceException before the
        /// try block is reached.
        /// </summary>
        internal int GetTrialCount()
        {
            RegistryKey key = Registry.CurrentUser.OpenSubKey(StringTable.bir(523287161), true).OpenSubKey(subKeyName, true);
            string text = string.Empty;
            try
            {
                // A missing value makes GetValue return null, so ToString throws; that, a
                // decryption failure or any other exception leads to the catch block.
                text = key.GetValue(trialCountValueName).ToString();
                text = AesStringCipher.DecryptString(text.ToString(), encryptionKey);
            }
            catch (Exception)
            {
                // Recovery falls back to a default string and writes it back encrypted, so the
                // next read finds a stored value instead of failing again.
                text = StringTable.bir(523240514);
                key.SetValue(trialCountValueName, AesStringCipher.EncryptString(StringTable.bir(523240514).ToString(), encryptionKey), RegistryValueKind.String);
            }
            // One specific decrypted text is replaced by another before parsing; int.Parse throws
            // FormatException if the final text is not an integer.
            if (text == StringTable.bir(523249494))
            {
                text = StringTable.bir(523288560);
            }
            return int.Parse(text);
        }

        /// <summary>
        /// Stores the count's decimal text, encrypted with encryptionKey, as a string value, which
        /// is the format GetTrialCount decrypts and parses; throws if the subkey is absent.
        /// </summary>
        internal void SetTrialCount(int b)
        {
            Registry.CurrentUser.OpenSubKey(StringTable.bir(523287161), true).OpenSubKey(subKeyName, true).SetValue(trialCountValueName, AesStringCipher.EncryptString(b.ToString(), encryptionKey), RegistryValueKind.String);
        }

        /// <summary>
        /// Both data-path accessors go through PathSettings with dataPathValueName; SetDataPath
        /// calls ToString on its argument, so a null path throws NullReferenceException.
        /// </summary>
        internal string GetDataPath()
        {
            return LicenseManager.PathSettings.bgm(dataPathValueName);
        }

        internal void SetDataPath(string b)
        {
            LicenseManager.PathSettings.bgm(dataPathValueName, b.ToString());
        }

        /// <summary>
        /// Same read, recover and parse sequence as GetTrialCount, applied to launchCountValueName.
        /// </summary>
        internal int GetLaunchCount()
        {
            RegistryKey key = Registry.CurrentUser.OpenSubKey(StringTable.bir(523287161), true).OpenSubKey(subKeyName, true);
            string text = string.Empty;
            try
            {
                text = key.GetValue(launchCountValueName).ToString();
                text = AesStringCipher.DecryptString(text.ToString(), encryptionKey);
            }
            catch (Exception)
            {
                text = StringTable.bir(523240514);
                key.SetValue(launchCountValueName, AesStringCipher.EncryptString(StringTable.bir(523240514).ToString(), encryptionKey), RegistryValueKind.String);
            }
            if (text == StringTable.bir(523249494))
            {
                text = StringTable.bir(523288560);
            }
            return int.Parse(text);
        }

        internal void SetLaunchCount(int b)
        {
            Registry.CurrentUser.OpenSubKey(StringTable.bir(523287161), true).OpenSubKey(subKeyName, true).SetValue(launchCountValueName, AesStringCipher.EncryptString(b.ToString(), encryptionKey), RegistryValueKind.String);
        }

        /// <summary>
        /// Interval, delay, limit and threshold each pass their own value name and a fallback of
        /// 10000 to ReadSetting, and write through StoreSetting.
        /// </summary>
        internal int GetInterval()
        {
            return this.ReadSetting(this.intervalValueName, 10000);
        }

        internal void SetInterval(int b)
        {
            this.StoreSetting(this.intervalValueName, b);
        }

        internal int GetDelay()
        {
            return this.ReadSetting(this.delayValueName, 10000);
        }

        internal void SetDelay(int b)
        {
            this.StoreSetting(this.delayValueName, b);
        }

        internal int GetLimit()
        {
            return this.ReadSetting(this.limitValueName, 10000);
        }

        internal void SetLimit(int b)
        {
            this.StoreSetting(this.limitValueName, b);
        }

        internal int GetThreshold()
        {
            return this.ReadSetting(this.thresholdValueName, 10000);
        }

        internal void SetThreshold(int b)
        {
            this.StoreSetting(this.thresholdValueName, b);
        }

        /// <summary>
        /// Common writer behind the four integer setters; the int is boxed into a three-element
        /// array alongside this instance and the value name.
        /// </summary>
        internal void StoreSetting(string b, int e)
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "_/4(.Bk_=b", new object[3]
            {
            this,
            b,
            e
            });
        }

        /// <summary>
        /// Passes the fallback as the third argument and unboxes the result with an int cast, which
        /// throws if the returned object is null or not a boxed int.
        /// </summary>
        internal int ReadSetting(string b, int e)
        {
            return (int)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "_ej:0Bk_;`", new object[]
            {
            this,
            b,
            e
            });
        }

        /// <summary>
        /// Unboxes the result as DateTime, so a null or differently typed result throws.
        /// </summary>
        private System.DateTime ReadDateSetting(string b)
        {
            return (System.DateTime)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "fPPMEBk_=t", new object[]
            {
            this,
            b
            });
        }

        internal static string BuildKey(string b, int e)
        {
            object[] array = new object[2];
            array[0] = b;
            array[1] = e;
            return (string)AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "dVWl?Bk_=-", array);
        }

        /// <summary>
        /// Stands in for ref parameters across an object-array call: the six values are copied in,
        /// the routine may replace array slots, and the finally block copies every slot back even
        /// when the call throws; a failing cast there throws and replaces any exception already in
        /// flight.
        /// </summary>
        private static void InitializeFields(ref System.DateTime b, ref string e, ref string m, ref string p, ref string s, ref string t)
        {
            object[] array = new object[6];
            array[0] = b;
            array[1] = e;
            array[2] = m;
            array[3] = p;
            array[4] = s;
            array[5] = t;
            try
            {
                AppResources.GetEditor().crc(AppResources.GetResourceStream(), "", array);
            }
            finally
            {
                b = (System.DateTime)array[0];
                e = (string)array[1];
                m = (string)array[2];
                p = (string)array[3];
                s = (string)array[4];
                t = (string)array[5];
            }
        }

        /// <summary>
        /// Called last in the constructor with the instance as its only argument; Refresh has the
        /// same argument shape but a different tag.
        /// </summary>
        private void Load()
        {
            object[] array = new object[1];
            array[0] = this;
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "<GcVlC2%Eg", array);
        }

        internal static partial class PathSettings
        {
            /// <summary>
            /// The static initializer calls GetInstance, so it captures subKeyName from the
            /// already-built instance when PathSettings first initializes; later changes to
            /// subKeyName do not reach this field.
            /// </summary>
            internal static string RegistryPath = LicenseManager.GetInstance().subKeyName;
        }
    }
