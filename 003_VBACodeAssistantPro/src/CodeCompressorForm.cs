/*
 * Shows VBA code from the VBE in a source editor, runs it through a SourceAnalyzer and shows the
 * result in a destination editor, then can write that result back to the module. LoadCode (current
 * procedure or whole module) and LoadComponent (one component) each replace the shared static
 * currentContext, which RenameToDestination, the write-back button and ProcessAllModules then
 * read. Checkbox and combo box handlers update CompressorSettings and rerun RenameToDestination so
 * the output follows the current options. Write-back always makes a timestamped copy of the
 * workbook file first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using VBACodeAssistantPro;
using ModuleKind = VBACodeAssistantPro.Extentions.ModuleKind;
using VBE = Microsoft.Vbe.Interop;
/// <summary>
/// The code compressor (Alt+D): loads a procedure or module, compresses it and writes it back.
/// </summary>
internal sealed partial class CodeCompressorForm : Form
{
	/// <summary>
	/// Holds the analyzer from the most recent run; each rerun or module in ProcessAllModules
	/// replaces it.
	/// </summary>
	SourceAnalyzer analyzer;
	/// <summary>
	/// Static, so every instance of the form shares one context; each LoadCode or LoadComponent
	/// call discards the previous one.
	/// </summary>
	internal static CodeContext currentContext;
	internal  string[] selectedLines;

	#region 构造函数
	public CodeCompressorForm()
	{
		//基类关于自动创建控件的生成函数
		InitializeComponent();

		// Runs after InitializeComponent because it needs the controls to exist;
		// ApplicationStartup also needs comboBox1.
		WindowHelper.ApplyFontToForm(this);

		ApplicationStartup();
	}
	#endregion


	#region 启动加载init

	/// <summary>
	/// 程序启动时的一些初始化
	/// </summary>
	private void ApplicationStartup()
	{
		// Must run before InitCompressModeComboBox, which adds one combo item per key of
		// CodeListBuilder.SheetColumns.
		CodeListBuilder.LoadWorkbookColumns();
		
		//初始化ComboBox
		InitCompressModeComboBox();

		// These values match the designer defaults, where the empty-line and comment checkboxes
		// start checked and the combo starts on its first item.
		CompressorSettings.RemoveEmptyLines = true;
		CompressorSettings.CurPattern = StandardPatterns.LabelFormat(SynthesisEnum.Unknown);
		CompressorSettings.displayC = true;
		CompressorSettings.checkBoxComment = true;
	}

	#endregion
	
	void InitCompressModeComboBox()
	{		
		string item;
		// Clearing drops the items the designer added, so the three fixed modes are not listed
		// twice.
		comboBox1.Items.Clear();
		comboBox1.Items.Add("脚本地图");
		comboBox1.Items.Add("样式0（类型）");
		comboBox1.Items.Add("样式1（类型、变量）");
		foreach (string key in CodeListBuilder.SheetColumns.Keys)
		{
			item = key;
			comboBox1.Items.Add(item);
		}
		// Clear resets the selection to -1, so this assignment always raises SelectedIndexChanged
		// and reruns the analysis; before any code is loaded, that rerun fails inside
		// RenameToDestination's catch.
		comboBox1.SelectedIndex = 0;
	}

	#region 窗体初始化、窗体关闭

	/// <summary>
	/// 复制txtDestination中的内容到剪贴板
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void Button1Click(object sender, EventArgs e)
	{
		try{
			// Strips every match of RegexIllegalVar followed by "=" from the output before copying
			// it.
			string source = System.Text.RegularExpressions.Regex.Replace(
				txtDestination.Text, RegexPatterns.RegexIllegalVar + "=", string.Empty);			

			// Clipboard.SetText throws on an empty string, so copying an empty destination does
			// nothing, with the exception swallowed.
			Clipboard.SetText(source);
		}catch(Exception)
		{}
	}

	void txtSource_Load(object sender, EventArgs e)
	{
	}

	void txtDestination_Load(object sender, EventArgs e)
	{
	}

	void txtDestination_VisibleChanged(object sender, EventArgs e)
	{
	}

	/// <summary>
	/// txtSource 控件的TextChanged事件
	/// textChanged时，调用RenameToDestination重命名txtDestination中的内容
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void txtSource_TextChanged(object sender, EventArgs e)
	{
		if (txtSource.Text != string.Empty)
		{
			// The placeholder is only replaced if RenameToDestination succeeds; on failure it
			// stays, and button6_Click refuses to write it back.
			txtDestination.Text =StringsConst.msgImportProbably;
		} 
		RenameToDestination();
	}
	/// <summary>
	/// 将原文本框中的变量和子程序进行重命名并显示
	/// </summary>
	void RenameToDestination()
	{
		try
		{
			txtSource.DoFolding();
			bool compressVariables = checkBoxCompressVariables.Checked;
			bool compressProcedures = checkBoxCompressSubName.Checked;
			// The analyzer is built from the shared currentContext and the two checkbox states;
			// the source editor's text is not passed to it.
			analyzer = new SourceAnalyzer(currentContext, compressVariables, compressProcedures);
			txtDestination.Text = analyzer.CleanedCode;
		}
		catch (Exception)
		{
		}
	}

	void txtDestination_TextChanged(object sender, EventArgs e)
	{
		// Refolds after every change, including the clear done when the form's visibility changes.
		txtDestination.DoFolding();
	}

	/// <summary>
	/// 控制是否删除空行
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void checkBoxRemoveEmptyLines_CheckedChanged(object sender, EventArgs e)
	{ 
		CompressorSettings.RemoveEmptyLines = checkBoxRemoveEmptyLines.Checked;
		RenameToDestination();
	}

	/// <summary>
	/// 读取当前过程的代码
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void btnInfo_Click(object sender, EventArgs e)
	{
		try
		{
			LoadCode(ModuleKind.CurrentProc);
			// If no procedure contains the cursor, LoadCode leaves SourceCodeSel empty; any
			// exception clears the editor instead.
			txtSource.Text = currentContext.SourceCodeSel;
		}
		catch (Exception)
		{
			txtSource.Text = string.Empty;
		}
	}

	#endregion

	#region 窗体各种按钮
	/// <summary>
	/// 读取选中过程或整个模块的代码
	/// </summary>
	/// <param name="prefixMode"></param>
	internal void LoadCode(ModuleKind prefixMode)
	{
		// Created before the pane check, so even an early return leaves a fresh, unfilled context
		// in place of the old one.
		currentContext = new CodeContext();
		currentContext.CodeMode = prefixMode;
		VBE.CodeModule activeMod;
		//激活VBE编辑器并获得当前选中的code Pane
		var helper = VBEHelper.GetInstance();
		string selProcCode;
		VBE.CodePane codePane = helper.GetActiveCodePane();
		if (codePane == null)//在没有打开VBA工程的情况，按下Alt+D就得报错
		{
			SystemHelper.ShowTimedMessage(IntPtr.Zero, StringsConst.msgvbproj, StringsConst.msgTitlePrompt, 0, 0, 3500);
			return;
		}
		
		//获得VBProject过程
		helper.GetActiveCodePane();
		helper.GetActiveVBProject();
		currentContext.CmpType = (int)helper.SelectedVBComponent.Type;
		currentContext.SourceModName = helper.SelectedVBComponent.Name;
		
		activeMod = helper.ActiveCodeModule;
		int startline;
		int countlines;
		string procName;
		VBE.VBProject project = helper.activevbproject;

		if (activeMod == null)
		{
			return;
		}

		startline = 0;
		countlines = 0;
		selProcCode = string.Empty;
		helper.GetActiveCodePane();
		activeMod = helper.ActiveCodeModule;
		
		// StdModule here means "whole module": it is refined by the component type, and any other
		// type, such as a document module, stays StdModule.
		if (prefixMode == ModuleKind.StdModule)
		{		
			switch (activeMod.Parent.Type)
			{
				case VBE.vbext_ComponentType.vbext_ct_StdModule:
					prefixMode = ModuleKind.StdModule;
					break;
				case VBE.vbext_ComponentType.vbext_ct_ClassModule:
					prefixMode = ModuleKind.ClassModule;
					break;
				case VBE.vbext_ComponentType.vbext_ct_MSForm:
					prefixMode = ModuleKind.FormModule;
					break;
				default:
					break;
			}
		}
		codePane = helper.GetActiveCodePane();
		currentContext.SourceCode = activeMod;

		switch(prefixMode)
		{
			case ModuleKind.CurrentProc:
				//取得当前procedure的内容
				VBE.vbext_ProcKind pkind;
				int row, row2, column1, column2;				
				// Only the start row of the selection is used to find the procedure.
				codePane.GetSelection(out row, out column1, out row2, out column2);
						
				// Returns an empty name when the row is outside any procedure, for example in the
				// declarations section; startline and countlines then stay 0.
				procName = activeMod.get_ProcOfLine(row, out pkind);
				if (!string.IsNullOrEmpty(procName))
				{
					//记录起始行和总共行数
					startline = activeMod.get_ProcStartLine(procName, pkind);
					countlines = activeMod.get_ProcCountLines(procName, pkind);
					
					selProcCode = activeMod[startline, countlines];
				}
				currentContext.SourceCodeSel = selProcCode;
				currentContext.StartLine1Based = startline;
				currentContext.NumberOfLines = countlines;
				break;
			case ModuleKind.StdModule:
			case ModuleKind.ClassModule:
				try
				{
					//取得所有procedure的内容
					selProcCode = activeMod[1, activeMod.CountOfLines];
					currentContext.SourceCodeSel = selProcCode;
					currentContext.StartLine1Based = 1;
					currentContext.NumberOfLines = activeMod.CountOfLines;
				}
				catch (Exception)
				{
					MessageBox.Show(StringsConst.msgOpendesign);
				}

				break;
			case ModuleKind.FormModule:
				//获得窗体代码及窗体上所有控件
				selProcCode = activeMod[1, activeMod.CountOfLines];
				string codemodname = activeMod.Name;
				currentContext.SourceCodeSel = selProcCode;
				currentContext.StartLine1Based = 1;
				currentContext.NumberOfLines = activeMod.CountOfLines;

				// Each control on the form's designer is stored under its own name; Dictionary.Add
				// throws if a name is already a key.
				foreach (object obj in ((dynamic)project.VBComponents.Item(codemodname).Designer).Controls)
				{
					dynamic c = obj;
					Dictionary<string, string> designerCodeMod = currentContext.SourceCodeDict;
					designerCodeMod.Add(c.Name, c.Name);
				}
				break;
		}
		currentContext.Foldata();
	}
	
	/// <summary>
	/// 读取指定部件的全部代码
	/// </summary>
	/// <param name="comp"></param>
	internal void LoadComponent(VBE.VBComponent comp)
	{
		currentContext = new CodeContext();
		// Works from the component passed in rather than the active code pane, so
		// ProcessAllModules can walk every component.
		VBE.CodeModule codeMod = comp.CodeModule;
		currentContext.SourceCode = codeMod;
		currentContext.SourceModName = comp.Name;
		currentContext.CmpType = (int)comp.Type;

		// Component types other than the three handled below keep the enum's default value.
		ModuleKind binCode = default(ModuleKind);
		switch (codeMod.Parent.Type)
		{
			default:
				break;
			case VBE.vbext_ComponentType.vbext_ct_StdModule:
				binCode = ModuleKind.StdModule;
				break;
			case VBE.vbext_ComponentType.vbext_ct_ClassModule:
				binCode = ModuleKind.ClassModule;
				break;
			case VBE.vbext_ComponentType.vbext_ct_MSForm:
				binCode = ModuleKind.FormModule;
				break;
		}


		string selProcCode = string.Empty;
		currentContext.CodeMode = binCode;

		// Guards the read so an empty module yields an empty string and NumberOfLines 0.
		if (codeMod.CountOfLines > 0)
		{
			selProcCode = codeMod[1, codeMod.CountOfLines];
		}

		currentContext.SourceCodeSel = selProcCode;
		currentContext.StartLine1Based = 1;
		currentContext.NumberOfLines = codeMod.CountOfLines;
		if (binCode == ModuleKind.FormModule)
		{
			// Control names are looked up through the active project by this module's name.
			foreach (object obj in ((dynamic)codeMod.VBE.ActiveVBProject.VBComponents.Item(codeMod.Name).Designer).Controls)
			{
				dynamic c = obj;
				Dictionary<string, string> designerCodeMod = currentContext.SourceCodeDict;
				designerCodeMod.Add(c.Name, c.Name);
			}
		}
		currentContext.Foldata();
    }
	
	/// <summary>
	/// 读取当前代码：[0]代码，[1]模块名，[2]控件名
	/// </summary>
	/// <param name="type"></param>
	internal static string[] ReadCodeLines(ModuleKind type)
	{
		VBE.CodeModule activeMod;
		VBEHelper helper;
		// Early returns give back this array with all three entries null.
		string[] strs = new string [3];//每次都创建一个新对象
		helper = VBEHelper.GetInstance();
		string selProcCode;
		VBE.CodePane pane = helper.GetActiveCodePane();
		if (pane == null)//在没有打开VBA工程的情况，按下Alt+D就得报错
		{
			SystemHelper.ShowTimedMessage(IntPtr.Zero, StringsConst.msgvbproj, StringsConst.msgTitlePrompt, 0, 0, 3500);
			return strs;
		}

		helper.GetActiveCodePane();
		helper.GetActiveVBProject();
		activeMod = helper.ActiveCodeModule;
		string procName, codemodname;
		VBE.VBProject project = helper.activevbproject;

		if (activeMod == null)
		{
			return strs;
		}

		selProcCode = string.Empty;
		helper.GetActiveCodePane();
		activeMod = helper.ActiveCodeModule;
		
		if (type == ModuleKind.StdModule)
		{		
			switch (activeMod.Parent.Type)
			{
				case VBE.vbext_ComponentType.vbext_ct_StdModule:
					type = ModuleKind.StdModule;
					break;
				case VBE.vbext_ComponentType.vbext_ct_ClassModule:
					type = ModuleKind.ClassModule;
					break;
				case VBE.vbext_ComponentType.vbext_ct_MSForm:
					type = ModuleKind.FormModule;
					break;
				default:
					break;
			}
		}
		pane = helper.GetActiveCodePane();
		
		switch(type)
		{
			case ModuleKind.CurrentProc:
				//取得当前procedure的内容
				VBE.vbext_ProcKind pkind;
				int row, row2, column1, column2;				
				pane.GetSelection(out row, out column1, out row2, out column2);
						
				procName = activeMod.get_ProcOfLine(row, out pkind);
				if (!string.IsNullOrEmpty(procName))
				{
					//记录起始行和总共行数
					int startline = activeMod.get_ProcStartLine(procName, pkind);
					int countlines = activeMod.get_ProcCountLines(procName, pkind);
					
					selProcCode = activeMod[startline, countlines];
				}
				break;
			case ModuleKind.StdModule:
				try
				{
					//取得所有procedure的内容
					selProcCode = activeMod[1, activeMod.CountOfLines];
				}
				catch (Exception)
				{
					MessageBox.Show(StringsConst.msgOpendesign);
				}

				break;
			case ModuleKind.ClassModule:
				selProcCode = activeMod[1, activeMod.CountOfLines];
				break;
			case ModuleKind.FormModule:
				//获得窗体代码及窗体上所有控件
				selProcCode = activeMod[1, activeMod.CountOfLines];
				codemodname = activeMod.Name;
				strs[1] = codemodname;

				foreach (object obj in ((dynamic)project.VBComponents.Item(codemodname).Designer).Controls)
				{
					dynamic c = obj;
					// strs[2] starts null, so the result begins with the separator: controls A and
					// B give separator+A+separator+B.
					strs[2] = string.Concat(strs[2], StringsConst.captionSeparator) + c.Name;
				}
				break;
		}
		// For a procedure outside any procedure name, or a failed read, this is the empty string.
		strs[0] = selProcCode;
		return strs;
	}
	
	/// <summary>
	/// 重新读取当前模块的代码
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void btnRename_Click(object sender, EventArgs e)
	{
		LoadCode(ModuleKind.StdModule);
		txtSource.Text = currentContext.SourceCodeSel;
		// The source editor's context menu stays disabled after a whole-module load.
		txtSource.ContextMenuEnabled = false;
	}

	/// <summary>
	/// 备份工作簿后将处理后的代码写回模块
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void button6_Click(object sender, EventArgs e)
	{
		// What a failed analysis leaves (the placeholder, or nothing) is not code, so nothing is
		// written back.
		if (txtDestination.Text == string.Empty || txtDestination.Text == StringsConst.msgImportProbably) return;
		// Runs before write-back; backup failures are swallowed, so write-back goes ahead even
		// without a copy.
		BackupWorkbook();
		// Passes the edited destination text, not the analyzer's result, so manual edits in that
		// editor are written too.
		currentContext.Foldata(txtDestination.Text);
		this.Hide();
		MessageBox.Show(StringsConst.msgWriteBackDone);
	}

	/// <summary>
	/// 在工作簿所在目录复制一份带时间戳的备份
	/// </summary>
	void BackupWorkbook()
	{
		try
		{
			VBEHelper.GetInstance().GetActiveVBProject();
			string fileName = VBEHelper.GetInstance().activevbproject.FileName;
			string name = Path.GetFileNameWithoutExtension(fileName);
			string extension = Path.GetExtension(fileName);
			string[] parts = new string[7];
			parts[0] = Path.GetDirectoryName(fileName);
			parts[1] = Path.DirectorySeparatorChar.ToString();
			parts[2] = name;
			parts[3] = StringsConst.backupSuffix;
			parts[4] = DateTime.Now.ToString(StringsConst.backupDateFormat);
			parts[5] = StringsConst.backupSeparator;
			parts[6] = extension;
			// With file "D:\w\Book.xlsm" the copy is "D:\w\Book" + backupSuffix + timestamp +
			// backupSeparator + ".xlsm", overwriting any copy with the same name.
			File.Copy(fileName, string.Concat(parts), true);
		}
		catch (Exception)
		{
		}
	}

	void button5_Click(object sender, EventArgs e)
	{
		ProcessAllModules();
	}

	/// <summary>
	/// 处理工程中所有模块并写回
	/// </summary>
	void ProcessAllModules()
	{
		// Cancel stops before any backup or change is made.
		if (MessageBox.Show(StringsConst.msgConfirmAll, StringsConst.msgConfirmAllTitle, MessageBoxButtons.OKCancel) == DialogResult.Cancel)
		{
			return;
		}
		// One backup covers the whole run, taken before any module changes.
		BackupWorkbook();
		VBEHelper helper = VBEHelper.GetInstance();
		helper.GetActiveVBProject();
		foreach (VBE.VBComponent component in helper.activevbproject.VBComponents)
		{
			if (component.CodeModule == null)
			{
				continue;
			}
			LoadComponent(component);
			// Blank or whitespace-only modules are skipped and not written back.
			if (currentContext.SourceCodeSel.Trim() != string.Empty)
			{
				// Uses the current checkbox and CompressorSettings values for every module.
				analyzer = new SourceAnalyzer(currentContext, checkBoxCompressVariables.Checked, checkBoxCompressSubName.Checked);
				currentContext.Foldata(analyzer.CleanedCode);
			}
		}
		// Afterwards currentContext and analyzer hold the last component processed.
		MessageBox.Show(StringsConst.msgAllDone);
		this.Hide();
	}

	void button2_Click(object sender, EventArgs e)
	{
		MessageBox.Show(StringsConst.msgCopyTip);
	}
	#endregion

	#region 各种CheckBox的CheckedChanged事件对应的Sub

	/// <summary>
	/// 切换处理样式
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void comboBox1_SelectedIndexChanged(object sender, EventArgs e)
	{
		string selectedMode = comboBox1.SelectedItem.ToString();
		switch (selectedMode)
		{
			case "脚本地图":
				CompressorSettings.CurPattern = StandardPatterns.LabelFormat(SynthesisEnum.Unknown);
				break;
			case "样式0（类型）":
				CompressorSettings.CurPattern = StandardPatterns.LabelFormat(SynthesisEnum.Styl1);
				break;
			case "样式1（类型、变量）":
				CompressorSettings.CurPattern = StandardPatterns.LabelFormat(SynthesisEnum.Styl2);
				break;
			default:
				// A workbook-column key is used directly as the pattern; a key equal to one of the
				// three fixed labels is taken by the matching case above.
				CompressorSettings.CurPattern = comboBox1.SelectedItem.ToString();
				break;
		}
		// Reruns the full source-changed path so the destination shows the new pattern.
		txtSource_TextChanged(null, null);
	}

	void button3_Click(object sender, EventArgs e)
	{
		MessageBox.Show(StringsConst.msgEditDB);
		// The trailing backslash makes explorer open the folder itself.
		Process.Start("explorer.exe", StringsConst.msgRegEditDir + AppConstants.DefaultDbDirectory + "\\");
	}

	void button4_Click(object sender, EventArgs e)
	{
		// Reloading columns then rebuilding the combo resets the selection to the first mode,
		// which reruns the analysis.
		CodeListBuilder.LoadWorkbookColumns();
		InitCompressModeComboBox();
	}

	/// <summary>
	/// 勾选压缩变量名时给出提示
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void checkBoxCompressVariables_CheckedChanged(object sender, EventArgs e)
	{
		if ((sender as CheckBox).Checked)
		{
			// Only warns; the new state takes effect the next time RenameToDestination runs.
			MessageBox.Show(StringsConst.msgCompressVariablesWarning);
		}
	}

	/// <summary>
	/// 勾选压缩过程名时给出提示
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void checkBoxCompressSubName_CheckedChanged(object sender, EventArgs e)
	{
		if ((sender as CheckBox).Checked)
		{
			MessageBox.Show(StringsConst.msgCompressProcWarning);
		}
	}

	/// <summary>
	/// 注释选项
	/// </summary>
	/// <param name="sender"></param>
	/// <param name="e"></param>
	void checkBoxComment_CheckedChanged(object sender, EventArgs e)
	{
		CompressorSettings.checkBoxComment = checkBoxComment.Checked;
		RenameToDestination();
	}

	#endregion

	void CodeCompressorForm_VisibleChanged(object sender, EventArgs e)
	{
		// Source is cleared first because that raises TextChanged and may refill the destination;
		// clearing the destination second leaves both editors empty.
		txtSource.Text = string.Empty;
		txtDestination.Text = string.Empty;
		if (!this.Visible)
		{
			// Returns focus to the VBE when the form is hidden, as button6_Click and
			// ProcessAllModules do.
			VBEHelper.GetInstance().ActivateVBE();
		}
	}

	void CodeCompressorForm_FormClosing(object sender, FormClosingEventArgs e)
	{
		VBEHelper.GetInstance().ActivateVBE();
	}

	private void btnStatsDB_Click(object sender, EventArgs e)
	{
		Process.Start(StringsConst.msgDatabaseLink);
	}
}
