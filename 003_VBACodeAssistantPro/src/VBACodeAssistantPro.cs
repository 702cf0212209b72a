/*
 * Defines Win32 and IME interop helpers, a 32-bit FNV-1a string hash, a builder for shuffled short
 * code strings, and a loader that reads an Excel worksheet into per-header value lists. It also
 * defines two typed value holders that convert from other value kinds by switching on their Kind
 * number. The workbook loader fills the static SheetColumns dictionary, and IsLoaded is cleared at
 * the start of a load and set again at the end. The caret helpers all go through
 * TryGetGuiThreadInfo, which queries the thread that owns the foreground window.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using OfficeOpenXml;
using static VBACodeAssistantPro.DBEnum;
using static VBACodeAssistantPro.ExcelHelper;
using static VBACodeAssistantPro.VBEHelper;


/// <summary>
/// Decides once, in the static constructor, whether the assembly marked by AssemblyMarker runs
/// under partial trust, and caches that answer for IsPartialTrust.
/// </summary>
internal static class PartialTrustCheck
{
	private static readonly bool isPartialTrust;

	static PartialTrustCheck()
	{
		isPartialTrust = DetectPartialTrust();
	}

	/// <summary>
	/// Returns true only when the assembly carries AllowPartiallyTrustedCallersAttribute and no
	/// other attribute rejects it. Runtimes older than major version 4, a rejecting attribute and
	/// any exception all give false.
	/// </summary>
	private static bool DetectPartialTrust()
	{
		try
		{
			if (Environment.Version.Major < 4)
				return false;
			var ownAssembly = typeof (AssemblyMarker).Assembly;
			var securityAssembly = typeof (SecurityCriticalAttribute).Assembly;
			var hasPartialTrustAttribute = false;
			foreach (var attribute in ownAssembly.GetCustomAttributes(inherit: false))
			{
				if (attribute is AllowPartiallyTrustedCallersAttribute)
				{
					hasPartialTrustAttribute = true;
					continue;
				}
				var type = attribute.GetType();
				// An attribute from the same assembly as SecurityCriticalAttribute whose full name
				// matches the table string is read through one byte-typed property, and any value
				// other than 2 ends the check with false. The cast to byte would throw if the
				// property were missing, and the catch then turns that into false.
				if (type.Assembly == securityAssembly
					&& StringTable.bir(523254440).Equals(type.FullName, StringComparison.Ordinal)
					&& (byte) type.GetProperty(StringTable.bir(523254525)).GetValue(attribute, null) != 2)
					return false;
			}
			return hasPartialTrustAttribute;
		}
		catch
		{
			return false;
		}
	}

	public static bool IsPartialTrust() => isPartialTrust;
}

internal sealed partial class WindowNative
{
	[DllImport("user32", EntryPoint = "PostMessage")]
	public static extern bool PostMessage(
		IntPtr hWnd,
		uint msg,
		IntPtr wParam,
		IntPtr lParam);

	[DllImport("kernel32", EntryPoint = "GetBinaryType")]
	public static extern bool GetBinaryType(string applicationName, out WindowNative.BinaryType binaryType);

	[DllImport("user32", EntryPoint = "GetParent")]
	public static extern IntPtr GetParent(IntPtr hWnd);

	[DllImport("user32", EntryPoint = "GetClassName")]
	public static extern int GetClassName(
		IntPtr hWnd,
		StringBuilder className,
		int maxCount);

	[DllImport("user32", EntryPoint = "SetForegroundWindow")]
	public static extern int SetForegroundWindow(IntPtr hWnd);

	[DllImport("user32", EntryPoint = "ShowWindow")]
	public static extern int ShowWindow(IntPtr hWnd, int command);

	[DllImport("user32", EntryPoint = "GetWindowRect")]
	public static extern bool GetWindowRect(IntPtr hWnd, out WindowNative.Rect rect);

	[DllImport("user32", EntryPoint = "GetClientRect")]
	public static extern bool GetClientRect(IntPtr hWnd, out WindowNative.Rect rect);

	[DllImport("user32", EntryPoint = "MoveWindow")]
	public static extern bool MoveWindow(
		IntPtr hWnd,
		int x,
		int y,
		int width,
		int height,
		bool repaint);

	[DllImport("user32", EntryPoint = "SendMessage")]
	public static extern int SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);

	[DllImport("user32", EntryPoint = "SendMessage")]
	public static extern int SendMessage(
		IntPtr hWnd,
		int msg,
		int wParam,
		string lParam);

	[DllImport("User32.dll", EntryPoint = "SetCursorPos")]
	public static extern bool SetCursorPos(int x, int y);

	[DllImport("user32", EntryPoint = "GetCursorPos")]
	public static extern bool GetCursorPos(out Point point);

	[DllImport("user32", EntryPoint = "GetFocus", CharSet = CharSet.Auto)]
	internal static extern IntPtr GetFocus();

	[DllImport("user32", EntryPoint = "GetForegroundWindow")]
	public static extern IntPtr GetForegroundWindow();

	[DllImport("user32", EntryPoint = "SetWindowPos")]
	public static extern bool SetWindowPos(
		IntPtr hWnd,
		IntPtr hWndInsertAfter,
		int x,
		int y,
		int width,
		int height,
		uint flags);

	[DllImport("user32", EntryPoint = "UpdateWindow")]
	public static extern bool UpdateWindow(IntPtr hWnd);

	[DllImport("kernel32", EntryPoint = "RtlMoveMemory")]
	public static extern void RtlMoveMemory(IntPtr destination, IntPtr source, int length);

	[DllImport("kernel32", EntryPoint = "VirtualProtect")]
	public static extern int VirtualProtect(
		IntPtr address,
		int size,
		int newProtect,
		ref IntPtr oldProtect);

	[DllImport("kernel32", EntryPoint = "GetModuleHandle", CharSet = CharSet.Auto, SetLastError = true)]
	public static extern IntPtr GetModuleHandle(string moduleName);

	[DllImport("kernel32", EntryPoint = "GetProcAddress")]
	public static extern IntPtr GetProcAddress(IntPtr module, string procName);

	[DllImport("user32", EntryPoint = "DialogBoxParamA")]
	public static extern int DialogBoxParamA(int instance, int template, int parent, int dialogProc, int initParam);

	[DllImport("user32", CharSet = CharSet.Ansi, EntryPoint = "SetWindowText")]
	public static extern int SetWindowText(int hWnd, string text);

	[DllImport("user32", EntryPoint = "GetCaretPos")]
	public static extern bool GetCaretPos(ref Point point);

	[DllImport("user32", EntryPoint = "GetWindowThreadProcessId")]
	private static extern uint GetWindowThreadProcessId(IntPtr hWnd, IntPtr processId);

	[DllImport("user32", EntryPoint = "GetGUIThreadInfo")]
	private static extern bool GetGUIThreadInfo(uint threadId, ref WindowNative.GuiThreadInfo info);

	[DllImport("User32.dll", EntryPoint = "ClientToScreen", CharSet = CharSet.Auto)]
	public static extern bool ClientToScreen(IntPtr hWnd, ref Point point);

	[DllImport("user32", EntryPoint = "GetActiveWindow")]
	public static extern IntPtr GetActiveWindow();

	[DllImport("user32", EntryPoint = "SetActiveWindow")]
	public static extern IntPtr SetActiveWindow(IntPtr hWnd);

	[DllImport("user32", EntryPoint = "SetParent")]
	public static extern int SetParent(IntPtr child, IntPtr newParent);

	[DllImport("user32", EntryPoint = "GetParent")]
	public static extern int GetParent(int hWnd);

	[DllImport("user32", EntryPoint = "FindWindowEx")]
	public static extern IntPtr FindWindow(IntPtr parent, IntPtr childAfter, string className, string windowName);

	[DllImport("User32", EntryPoint = "OpenClipboard")]
	public static extern bool OpenClipboard(IntPtr owner);

	[DllImport("User32", EntryPoint = "CloseClipboard")]
	public static extern bool CloseClipboard();

	[DllImport("User32", EntryPoint = "EmptyClipboard")]
	public static extern bool EmptyClipboard();

	[DllImport("User32", EntryPoint = "IsClipboardFormatAvailable")]
	public static extern bool IsClipboardFormatAvailable(int format);

	[DllImport("User32", EntryPoint = "GetClipboardData")]
	public static extern IntPtr GetClipboardData(int format);

	[DllImport("User32", CharSet = CharSet.Unicode, EntryPoint = "SetClipboardData")]
	public static extern IntPtr SetClipboardData(int format, IntPtr data);

	[DllImport("user32", EntryPoint = "keybd_event")]
	public static extern void keybd_event(byte virtualKey, byte scanCode, int flags, int extraInfo);

	[DllImport("user32", EntryPoint = "RedrawWindow")]
	public static extern bool RedrawWindow(IntPtr hWnd, IntPtr updateRect, IntPtr updateRegion, WindowNative.RedrawFlags flags);

	/// <summary>
	/// Returns null when there is no foreground window or when GetGUIThreadInfo fails. Size must be
	/// set to the marshalled struct size before the call, because the Win32 function checks it.
	/// </summary>
	public static WindowNative.GuiThreadInfo? TryGetGuiThreadInfo()
	{
		var foreground = GetForegroundWindow();
		if (!(foreground != IntPtr.Zero))
			return new WindowNative.GuiThreadInfo?();
		var threadId = GetWindowThreadProcessId(foreground, IntPtr.Zero);
		var info = new WindowNative.GuiThreadInfo();
		info.Size = Marshal.SizeOf(info);
		if (!GetGUIThreadInfo(threadId, ref info))
			return new WindowNative.GuiThreadInfo?();
		return new WindowNative.GuiThreadInfo?(info);
	}

	/// <summary>
	/// When the thread info cannot be read, the default struct is used: a zero caret rectangle and
	/// a zero focus window. The ignored ClientToScreen result means that a failed conversion still
	/// returns the client-relative point.
	/// </summary>
	public static Point GetCaretBottomLeft()
	{
		var info = TryGetGuiThreadInfo().GetValueOrDefault();
		var point = new Point(info.CaretRect.Left, info.CaretRect.Bottom);
		_ = ClientToScreen(info.FocusWindow, ref point);
		return point;
	}

	/// <summary>
	/// Gives the caret rectangle in client coordinates of the focus window, or all zeros when the
	/// thread info is unavailable.
	/// </summary>
	public static WindowNative.Rect GetGuiCaretRect() => TryGetGuiThreadInfo().GetValueOrDefault().CaretRect;

	public static Point GetCaretTopLeft()
	{
		var info = TryGetGuiThreadInfo().GetValueOrDefault();
		var point = new Point(info.CaretRect.Left, info.CaretRect.Top);
		_ = ClientToScreen(info.FocusWindow, ref point);
		return point;
	}

	public void ProcessTextInput(string text)
	{
		_ = GetForegroundWindow();
		if (string.IsNullOrEmpty(text))
			return;
		_ = TryGetGuiThreadInfo();
	}

	/// <summary>
	/// Each failed OpenClipboard sleeps 10 ms and recurses with one try fewer. With the default of
	/// 10, that makes up to 11 attempts and about 100 ms of waiting before it gives up silently,
	/// leaving the clipboard unchanged.
	/// </summary>
	public static void SetClipboardText(string text, int tries = 10)
	{
		if (!OpenClipboard(IntPtr.Zero))
		{
			// Held by another process: tried again a little later, a few times.
			if (tries <= 0) return;
			System.Threading.Thread.Sleep(10);
			SetClipboardText(text, tries - 1);
		}
		else
		{
			EmptyClipboard();
			// Format 13 is CF_UNICODETEXT, matching the UTF-16 global memory from
			// StringToHGlobalUni. The clipboard must be emptied while open, and closed afterwards,
			// or other processes stay locked out.
			SetClipboardData(13, Marshal.StringToHGlobalUni(text));
			CloseClipboard();
		}
	}

	/// <summary>
	/// Mirrors the Win32 GUITHREADINFO layout field for field, so the field order and types must
	/// not change. Size is the cbSize member that TryGetGuiThreadInfo fills before the call.
	/// </summary>
	public struct GuiThreadInfo
	{
		public int Size;
		public int Flags;
		public IntPtr ActiveWindow;
		public IntPtr FocusWindow;
		public IntPtr CaptureWindow;
		public IntPtr MenuOwnerWindow;
		public IntPtr MoveSizeWindow;
		public IntPtr CaretWindow;
		public WindowNative.Rect CaretRect;
	}

	/// <summary>
	/// Matches the Win32 RECT layout, with edges in pixels, so the four fields must stay in this
	/// order.
	/// </summary>
	public struct Rect
	{
		public int Left;
		public int Top;
		public int Right;
		public int Bottom;
	}
}

internal sealed class InputItemBuilder
{
	internal int ItemIndex;
	internal HeaderKind Component;
	internal ScopeKind ProjectItem;
	internal string CodeBody;
	internal string ItemName = string.Empty;
	internal string ModuleName = string.Empty;

	public InputItemBuilder()
		: base()
	{
	}

	/// <summary>
	/// Builds a text-type InputItem from the builder fields. The item name becomes the item's name
	/// and the prefix of its content, ItemIndex becomes the sort order, and CodeBody goes into
	/// category. The remark joins ModuleName and ItemName between table strings.
	/// </summary>
	internal InputItem CreateInputItem()
	{
		var inputItem = new InputItem();
		inputItem.SetName(ItemName);
		inputItem.SetSortOrder(ItemIndex);
		inputItem.codeType = CodeType.text;
		inputItem.category = CodeBody;
		inputItem.SetContent(ItemName + StringTable.bir(523241979));
		inputItem.remark = StringTable.bir(523288124) + ModuleName + StringTable.bir(523254862) + ItemName + StringTable.bir(523288118);
		return inputItem;
	}
}

internal sealed class StringHasher
{
	/// <summary>
	/// Computes 32-bit FNV-1a over UTF-16 code units, not bytes: a null input gives 0, and an empty
	/// string gives the offset basis 2166136261. Multiplication wraps modulo 2^32. For example, "a"
	/// gives (0x811C9DC5 ^ 0x61) * 16777619, which is 0xE40C292C.
	/// </summary>
	internal static uint ComputeFnv1aHash(string text)
	{
		uint hash = default;
		if (text != null)
		{
			hash = 2166136261U;
			int i = 0;
			while (i < text.Length)
			{
				hash = (((uint) text[i] ^ hash) * 16777619U);
				i++;
			}
		}
		return hash;
	}
}

internal static partial class CodeListBuilder
{
	private static string tripleCodeChars;
	private static string fiveCharCodeChars;
	internal static string[,] CodeGrid;
	internal static bool IsLoaded;
	internal static Dictionary<string, List<string>> SheetColumns;
	/// <summary>
	/// Loads the character pools and the 2x2 grid from the string table. It starts with an empty
	/// column dictionary and IsLoaded false.
	/// </summary>
	static CodeListBuilder()
	{
		tripleCodeChars = StringTable.bir(523283309);
		fiveCharCodeChars = StringTable.bir(523283148);
		var arr_string = new string[2, 2];
		arr_string[0, 0] = StringTable.bir(523283181);
		arr_string[0, 1] = StringTable.bir(523282960);
		arr_string[1, 0] = StringTable.bir(523282981);
		arr_string[1, 1] = StringTable.bir(523283014);
		CodeGrid = arr_string;
		IsLoaded = (false);
		SheetColumns = new Dictionary<string, List<string>>();
	}

	/// <summary>
	/// Takes one character from each of three index bands of tripleCodeChars, 0-14, 15-29 and
	/// 30-43, giving 15*15*14 = 3150 combinations. The pool must hold at least 44 characters or
	/// Substring throws.
	/// </summary>
	internal static List<string> BuildTripleCodes()
	{
		var list = new List<string>();
		for (int i = 0; i < 15; i++)
		{
			for (int j = 15; j < 30; j++)
			{
				for (int k = 30; k < 44; k++)
					list.Add(tripleCodeChars.Substring(i, 1) + tripleCodeChars.Substring(j, 1) + tripleCodeChars.Substring(k, 1));
			}
		}
		Shuffle<string>(list);
		// Distinct keeps the first occurrence of each code in the shuffled order, so the result
		// stays shuffled. It only shrinks when the pool repeats characters across bands.
		return list.Distinct<string>().ToList<string>();
	}

	/// <summary>
	/// The outer loop runs once, so every code starts with the first character of one table string.
	/// The next eight positions each draw from the first three characters of the other, giving 3^8
	/// = 6561 codes before Distinct.
	/// </summary>
	internal static List<string> BuildNineCharCodes()
	{
		var list = new List<string>();
		for (int i = 0; i < 1; i++)
		{
			for (int j = 0; j < 3; j++)
			{
				for (int k = 0; k < 3; k++)
				{
					for (int l = 0; l < 3; l++)
					{
						for (int m = 0; m < 3; m++)
						{
							for (int n = 0; n < 3; n++)
							{
								for (int num = 0; num < 3; num++)
								{
									for (int num2 = 0; num2 < 3; num2++)
									{
										for (int num3 = 0; num3 < 3; num3++)
											list.Add(StringTable.bir(523282843).Substring(i, 1) + StringTable.bir(523282835).Substring(j, 1) + StringTable.bir(523282835).Substring(k, 1) + StringTable.bir(523282835).Substring(l, 1) + StringTable.bir(523282835).Substring(m, 1) + StringTable.bir(523282835).Substring(n, 1) + StringTable.bir(523282835).Substring(num, 1) + StringTable.bir(523282835).Substring(num2, 1) + StringTable.bir(523282835).Substring(num3, 1));
									}
								}
							}
						}
					}
				}
			}
		}
		Shuffle<string>(list);
		return list.Distinct<string>().ToList<string>();
	}

	/// <summary>
	/// Draws one character from each of five bands of fiveCharCodeChars, 0-4, 5-9, 10-14, 15-19 and
	/// 20-25. That gives 5*5*5*5*6 = 3750 codes, and the pool must have at least 26 characters.
	/// </summary>
	internal static List<string> BuildFiveCharCodes()
	{
		var list = new List<string>();
		for (int i = 0; i < 5; i++)
		{
			for (int j = 5; j < 10; j++)
			{
				for (int k = 10; k < 15; k++)
				{
					for (int l = 15; l < 20; l++)
					{
						for (int m = 20; m < 26; m++)
							list.Add(fiveCharCodeChars.Substring(i, 1) + fiveCharCodeChars.Substring(j, 1) + fiveCharCodeChars.Substring(k, 1) + fiveCharCodeChars.Substring(l, 1) + fiveCharCodeChars.Substring(m, 1));
					}
				}
			}
		}
		Shuffle<string>(list);
		return list.Distinct<string>().ToList<string>();
	}

	/// <summary>
	/// Fisher-Yates shuffle in place: each position from the end swaps with a random index at or
	/// below it, so every permutation is equally likely for one Random sequence. An empty list is
	/// left as is.
	/// </summary>
	internal static void Shuffle<T>(List<T> items)
	{
		var rnd = new Random();
		for (int last = items.Count - 1; last >= 0; last--)
		{
			int index = rnd.Next(0, last + 1);
			T value = items[index];
			items[index] = items[last];
			items[last] = value;
		}
	}

	/// <summary>
	/// Refills SheetColumns from the named worksheet of the workbook in the default database
	/// directory. Any failure is swallowed after disposing the package, and IsLoaded still becomes
	/// true. Readers should therefore treat IsLoaded as "load attempted" and check SheetColumns for
	/// content.
	/// </summary>
	internal static void LoadWorkbookColumns()
	{
		ExcelPackage package = default;
		SheetColumns.Clear();
		IsLoaded = false;
		try
		{
			package = new ExcelPackage(new FileInfo(AppConstants.DefaultDbDirectory + StringTable.bir(523249340)));
			// When no worksheet passes IsNamingSheet, the sheet is first copied from the template
			// workbook and saved, so the lookup below can find it. The filter delegate is created
			// once and cached in WorksheetFilterHolder.
			if (!package.Workbook.Worksheets.Any<ExcelWorksheet>(WorksheetFilterHolder.WorksheetFilter ?? (WorksheetFilterHolder.WorksheetFilter = new Func<ExcelWorksheet, bool>(WorksheetFilterHolder.Instance.IsNamingSheet))))
			{
				CopySheetData(package);
			}
			ExcelWorksheet excelWorksheet = package.Workbook.Worksheets[StringTable.bir(523283324)];
			// Dimension is null on an empty sheet, so this line would throw and the catch would
			// leave SheetColumns partly filled or empty.
			int lastRow = excelWorksheet.Dimension.End.Row;
			int lastColumn = excelWorksheet.Dimension.End.Column;
			for (int i = 1; i <= lastColumn; i++)
			{
				// Row 1 holds column headers; columns with a blank or empty header are skipped. A
				// duplicate header makes Add throw, and the catch then abandons the remaining columns.
				string header = excelWorksheet.Cells[1, i].Value?.ToString().Trim() ?? string.Empty;
				if (header != string.Empty)
				{
					SheetColumns.Add(header, new List<string>());
					for (int j = 2; j <= lastRow; j++)
					{
						string value = string.Empty;
						if (excelWorksheet.Cells[j, i].Value != null)
						{
							// A table string is removed from each cell's text, and cells that end
							// up empty are not added. For example, a cell that contains only that
							// string is dropped.
							value = excelWorksheet.Cells[j, i].Value.ToString().Replace(StringTable.bir(523251011), string.Empty);
						}
						if (value != string.Empty)
						{
							SheetColumns[header].Add(value);
						}
					}
				}
			}
			package.Dispose();
		}
		catch
		{
			package?.Dispose();
		}
		IsLoaded = true;
	}

	/// <summary>
	/// Copies every non-null cell of the named sheet in the application-data template workbook into
	/// a new sheet of the same name in the target package, then saves the target. On failure, only
	/// the template package is disposed, and the target stays open for its caller.
	/// </summary>
	internal static void CopySheetData(ExcelPackage package)
	{
		ExcelPackage package2 = null;
		try
		{
			package2 = new ExcelPackage(new FileInfo(AppConstants.AppdataDirectory + StringTable.bir(523282821)));
			var worksheet = package2.Workbook.Worksheets[StringTable.bir(523283324)];
			// Add throws if the target already has a sheet with this name. The catch then skips
			// the copy and the save.
			var worksheet2 = package.Workbook.Worksheets.Add(StringTable.bir(523283324));
			int row = worksheet.Dimension.End.Row;
			int column = worksheet.Dimension.End.Column;
			for (int i = 1; i <= column; i++)
			{
				for (int j = 1; j <= row; j++)
				{
					if (worksheet.Cells[j, i].Value != null)
					{
						worksheet2.Cells[j, i].Value = worksheet.Cells[j, i].Value;
					}
				}
			}
			package.Save();
			package2.Dispose();
		}
		catch
		{
			package2?.Dispose();
		}
	}

	[Serializable]
	private sealed partial class WorksheetFilterHolder
	{
		/// <summary>
		/// Holds the lazily created worksheet filter so LoadWorkbookColumns builds the delegate
		/// only on its first use.
		/// </summary>
		public static Func<ExcelWorksheet, bool> WorksheetFilter;

		public static readonly WorksheetFilterHolder Instance = new WorksheetFilterHolder();
	}
}


internal sealed class ImeInterop
{
	[DllImport("Imm32", EntryPoint = "ImmGetContext")]
	public static extern IntPtr ImmGetContext(IntPtr hWnd);

	[DllImport("Imm32", EntryPoint = "ImmReleaseContext")]
	public static extern bool ImmReleaseContext(IntPtr hWnd, IntPtr context);

	[DllImport("Imm32", CharSet = CharSet.Unicode, EntryPoint = "ImmGetCompositionStringW")]
	private static extern int ImmGetCompositionString(IntPtr context, int index, byte[] buffer, int bufferLength);

	/// <summary>
	/// Reads the IME result string of a window's input context in two calls. The first call, with a
	/// null buffer, returns the length in bytes. The second call fills a buffer of that size, which
	/// is decoded as UTF-16. 2048 is GCS_RESULTSTR.
	/// </summary>
	public string ReadCompositionString(IntPtr handle)
	{
		IntPtr context = ImmGetContext(handle);
		string result;
		try
		{
			int length = ImmGetCompositionString(context, 2048, null, 0);
			if (length > 0)
			{
				byte[] buffer = new byte[length];
				ImmGetCompositionString(context, 2048, buffer, length);
				result = Encoding.Unicode.GetString(buffer);
			}
			else
			{
				result = string.Empty;
			}
		}
		finally
		{
			// The context is released in finally, so it is freed even if a call or the decoding
			// throws.
			ImmReleaseContext(handle, context);
		}
		return result;
	}
}

/// <summary>
/// Stores a bool under kind number 19 and converts other value kinds into it by their Kind.
/// </summary>
internal sealed class BooleanValue : DataValue
{
	private bool value;

	public bool GetBool()
	{
		return value;
	}

	public void SetBool(bool newValue)
	{
		value = newValue;
	}

	public override object GetObjectValue()
	{
		return (object) GetBool();
	}

	public override void SetObjectValue(object newValue) => SetBool(Convert.ToBoolean(newValue));

	public override int Kind
	{
		get { return 19; }
	}

	/// <summary>
	/// bno is copied from the source before the switch, so an unsupported kind throws
	/// ArgumentOutOfRangeException after that copy has already happened. Numeric sources become
	/// true when they are nonzero, and pointer kinds 15 and 18 become true when they are not zero.
	/// </summary>
	public override DataValue CopyFrom(DataValue other)
	{
		bno(other.bno());
		switch (other.Kind)
		{
			case 19:
				SetBool(((BooleanValue) other).GetBool());
				break;
			case 8:
				SetBool(Convert.ToBoolean(((IntegerValue) other).GetInt()));
				break;
			case 7:
				SetBool(Convert.ToBoolean(((LongValueNode) other).LongValue));
				break;
			case 13:
				SetBool(Convert.ToBoolean(((ShortVariant) other).GetShort()));
				break;
			case 2:
				SetBool(Convert.ToBoolean(((DoubleValue2) other).bjl()));
				break;
			case 11:
				SetBool(Convert.ToBoolean(((UInt64DataValue) other).ReadUInt64()));
				break;
			case 20:
				SetBool(Convert.ToBoolean(((DecimalCell) other).ank()));
				break;
			case 15:
				SetBool(((IntPtrValue) other).GetValue() != IntPtr.Zero);
				break;
			case 18:
				SetBool(((UnsignedNativeValueNode) other).NativeValue != UIntPtr.Zero);
				break;
			case 5:
				SetBool(Convert.ToBoolean(((ValueBox2) other).GetValue()));
				break;
			case 4:
				SetBool(Convert.ToBoolean(((SByteValue) other).GetSByte()));
				break;
			case 10:
				SetBool(Convert.ToBoolean(((ByteDataValue) other).ReadByte()));
				break;
			case 22:
				SetBool(Convert.ToBoolean((object) ((DoubleValue) other).bab()));
				break;
			default:
				throw new ArgumentOutOfRangeException();
		}
		return this;
	}

	public override DataValue Clone()
	{
		var copy = new BooleanValue();
		copy.SetBool(value);
		copy.bno(bno());
		return copy;
	}
}

/// <summary>
/// Stores an int under kind number 8.
/// </summary>
internal sealed class IntegerValue : DataValue
{
	private int value;

	public int GetInt()
	{
		return value;
	}

	public void SetInt(int newValue)
	{
		value = newValue;
	}

	public override object GetObjectValue()
	{
		return (object) GetInt();
	}

	/// <summary>
	/// Types the code lists are cast explicitly and truncate: a long of 4294967297 becomes 1, and a
	/// double of 2.9 becomes 2. All other types go through Convert.ToInt32, which throws
	/// OverflowException on out-of-range values instead of wrapping.
	/// </summary>
	public override void SetObjectValue(object newValue)
	{
		if (newValue is long)
		{
			SetInt((int) (long) newValue);
		}
		else if (newValue is ushort)
		{
			SetInt((int) (ushort) newValue);
		}
		else if (newValue is uint)
		{
			SetInt((int) (uint) newValue);
		}
		else if (newValue is ulong)
		{
			SetInt((int) (ulong) newValue);
		}
		else if (newValue is float)
		{
			SetInt((int) (float) newValue);
		}
		else if (newValue is double)
		{
			SetInt((int) (double) newValue);
		}
		else
		{
			SetInt(Convert.ToInt32(newValue));
		}
	}

	public override DataValue Clone()
	{
		var copy = new IntegerValue();
		copy.SetInt(value);
		copy.bno(bno());
		return copy;
	}

	public override int Kind
	{
		get { return 8; }
	}

	/// <summary>
	/// Converts from other kinds by number, with bno copied first. Booleans become 1 or 0. Kinds 7,
	/// 22 and 5 use Convert.ToInt32 and can throw on overflow, while the explicit casts in the
	/// other cases follow C# cast rules. Kinds not listed, such as 3, throw
	/// ArgumentOutOfRangeException.
	/// </summary>
	public override DataValue CopyFrom(DataValue other)
	{
		bno(other.bno());
		switch (other.Kind)
		{
			case 19:
				SetInt((int) Convert.ToByte(((BooleanValue) other).GetBool()));
				break;
			case 10:
				SetInt((int) ((ByteDataValue) other).ReadByte());
				break;
			case 13:
				SetInt((int) ((ShortVariant) other).GetShort());
				break;
			case 8:
				SetInt(((IntegerValue) other).GetInt());
				break;
			case 4:
				SetInt((int) ((SByteValue) other).GetSByte());
				break;
			case 20:
				SetInt((int) ((DecimalCell) other).ank());
				break;
			case 7:
				SetInt(Convert.ToInt32(((LongValueNode) other).LongValue));
				break;
			case 22:
				SetInt(Convert.ToInt32((object) ((DoubleValue) other).bab()));
				break;
			case 5:
				SetInt(Convert.ToInt32(((ValueBox2) other).GetValue()));
				break;
			case 15:
				SetInt((int) ((IntPtrValue) other).GetValue());
				break;
			case 18:
				SetInt((int) (uint) ((UnsignedNativeValueNode) other).NativeValue);
				break;
			case 21:
				SetInt((int) ((ExtendedCell) other).bjj());
				break;
			case 12:
				SetInt((int) ((CharValue) other).ani());
				break;
			case 11:
				SetInt((int) ((UInt64DataValue) other).ReadUInt64());
				break;
			case 2:
				SetInt((int) ((DoubleValue2) other).bjl());
				break;
			default:
				throw new ArgumentOutOfRangeException();
		}
		return this;
	}
}
