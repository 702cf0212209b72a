/*
 * Keeps timestamped copies of the index SQLite database file in a backup folder under the app-data
 * directory, and imports or exports that file. Change detection compares the file's last write
 * time, formatted to the second, with a value saved by RecordDbTimestamp. CheckBackupDir uses the
 * same second-level time to treat a backup whose write time matches the live file as already made.
 * BackupDatabase and ExportDatabase vacuum the database through TreeNodeHelper's NodeDB before
 * copying. ImportDatabase backs up first, copies the chosen file over the live one, judges success
 * by comparing write times, and then reloads the code library menu.
 */
using System;
using System.Data.SQLite;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using VBACodeAssistantPro;

internal static class DatabaseBackup
{
	/// <summary>
	/// Last write time saved by RecordDbTimestamp. While it is empty, HasDbChanged always reports a
	/// change, because no formatted time equals an empty string.
	/// </summary>
	private static string Str当前DB修改日期 = string.Empty;

	//路径永不改变
	private static string ODBPath = AppConstants.DefaultDbDirectory + DBHelper.Instance.IndexDBName;

	/// <summary>
	/// Backup folder. BackupDatabase creates it on demand, and CheckBackupDir needs it to exist.
	/// </summary>
	private static string BackupDir = AppConstants.AppdataDirectory + "\\Code8\\DB备份";

	//判断用数据库是否有改变
	public static bool HasDbChanged()
	{
		bool result;
		string text = DatabaseBackup.Str当前DB修改日期;
		DateTime dateTime = new FileInfo(ODBPath).LastWriteTime;
		// Times are compared at one-second resolution, so a write within the same second as the
		// saved one is not seen as a change.
		result = (text != dateTime.ToString("yyyy.MM.dd_HH:mm:ss"));
		return result;
	}

	//更新本次数据库最后一次修改日期
	public static void RecordDbTimestamp()
	{
		DatabaseBackup.Str当前DB修改日期 = new FileInfo(DatabaseBackup.ODBPath).LastWriteTime.ToString("yyyy.MM.dd_HH:mm:ss");
	}

	public static string BackupDatabase(string name)
	{
        SystemHelper.DeleteOldFiles(BackupDir, 60, 20);

        string text = string.Empty;

        if (!System.IO.Directory.Exists(BackupDir))
        {
            System.IO.Directory.CreateDirectory(BackupDir);
        }

		// Skips the copy when a backup with the live file's write time already exists. A copy
		// keeps the source's write time, so this finds an earlier backup of the same state.
		if (DatabaseBackup.CheckBackupDir())
		{
			return Constants.vbNullString;
		}
		try
		{
			TreeNodeHelper.Instance.NodeDB.ExecuteCommand("vacuum", (SQLiteParameter[])null);
			
			// The name is the prefix, a space and the write time read after the vacuum. It uses
			// hyphens in place of the colons of the comparison format, because a Windows file name
			// can't hold colons.
			text = BackupDir + "\\" + name + File.GetLastWriteTime(DatabaseBackup.ODBPath).ToString(" yyyy.MM.dd_HH-mm-ss-ff") + ".db";
			File.Copy(DatabaseBackup.ODBPath, text);
		}
		catch
		{
		}
		//返回备份文件名称及备份信息，条件判断是否备份成功
		if (File.Exists(text))
		{
			// Success is judged by whether the file is present, not by the swallowed exception.
			// Right(text, 19) keeps the end of the name, from the second month digit through
			// ".db".
			return "备份成功：" + Strings.Right(text, 19);
		}
		return Constants.vbNullString;
	}

	public static string ExportDatabase(string targetPath)
	{
		try
		{
			TreeNodeHelper.Instance.NodeDB.ExecuteCommand("vacuum", (SQLiteParameter[])null);
			// Overwrites any existing file at targetPath.
			File.Copy(DatabaseBackup.ODBPath, targetPath, true);
		}
		catch
		{
		}
		if (File.Exists(targetPath))
		{
			return "备份成功：" + Strings.Right(targetPath, 19);
		}
		return Constants.vbNullString;
	}

	public static void ImportDatabase()
	{
		OpenFileDialog openFileDialog = new OpenFileDialog();
		openFileDialog.Reset();
		openFileDialog.InitialDirectory = DatabaseBackup.BackupDir;
		openFileDialog.Filter = "Db4X File(.Db)|*.db";
		openFileDialog.RestoreDirectory = false;
		//导入按钮点击
		if (openFileDialog.ShowDialog() == DialogResult.OK)
		{
			// The current database is backed up before it is overwritten, and is not overwritten
			// without a backup.
			DatabaseBackup.BackupDatabase(string.Empty);
			string sourcePath = openFileDialog.FileName;
			string targetPath = DatabaseBackup.ODBPath;
			try
			{
				// The overwrite happens only if a backup matching the live file's write time
				// exists, which the BackupDatabase call above either creates or finds.
				if (DatabaseBackup.CheckBackupDir()) File.Copy(sourcePath, targetPath, true);
			}
			catch
			{
			}
			DateTime lastWriteTime = File.GetLastWriteTime(openFileDialog.FileName);
			DateTime lastWriteTime2 = File.GetLastWriteTime(DatabaseBackup.ODBPath);
			// A completed copy carries the source's write time, so matching times to the second
			// mean the live file was replaced.
			if (lastWriteTime.ToString("yyyy.MM.dd_HH:mm:ss") == lastWriteTime2.ToString("yyyy.MM.dd_HH:mm:ss"))
			{
				CodeLibraryMenu.ContextMenu = null;
				SystemHelper.ShowTimedMessage(IntPtr.Zero, "VBAEditW64", "VbaWindow", 0, 0, 1500);
				CodeLibraryMenu.Reload(true);
				// The imported state is then backed up under the "导入后" prefix.
				DatabaseBackup.BackupDatabase("导入后");
				MessageBox.Show("导入成功");
			}
			else
			{
				MessageBox.Show("导入失败");
			}
		}
		openFileDialog.Dispose();
	}

	private static bool CheckBackupDir()
	{
		// Scans every file for one whose write time, to the second, equals the live database's.
		// GetFiles throws if the folder is missing; both callers run after BackupDatabase has
		// created it.
		DirectoryInfo directoryInfo = new DirectoryInfo(BackupDir);
		FileInfo[] files = directoryInfo.GetFiles();
		for (int i = 0; i < files.Length; i++)
		{
			FileInfo fileInfo = files[i];
			if (fileInfo.LastWriteTime.ToString("yyyy.MM.dd_HH:mm:ss") == File.GetLastWriteTime(ODBPath).ToString("yyyy.MM.dd_HH:mm:ss"))
			{
				return true;
			}
		}
		return false;
	}
}
