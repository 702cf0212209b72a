partial class CodeCompressorForm
{
	/// <summary>
	/// Designer variable used to keep track of non-visual components.
	/// </summary>
	private System.ComponentModel.IContainer components;
	
	/// <summary>
	/// Disposes resources used by the control.
	/// </summary>
	/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
	protected override void Dispose(bool disposing)
	{
		if (disposing) {
			if (this.components != null) {
				this.components.Dispose();
			}
		}
		base.Dispose(disposing);
	}
	
	/// <summary>
	/// This method is required for Windows Forms designer support.
	/// Do not change the method contents inside the source code editor. The Forms designer might
	/// not be able to load this method if it was changed manually.
	/// </summary>
	private void InitializeComponent()
	{
		System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CodeCompressorForm));
		this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
		this.panel2 = new System.Windows.Forms.Panel();
		this.panelBtn2 = new System.Windows.Forms.GroupBox();
		this.checkBoxCompressSubName = new System.Windows.Forms.CheckBox();
		this.checkBoxCompressVariables = new System.Windows.Forms.CheckBox();
		this.button4 = new System.Windows.Forms.Button();
		this.button3 = new System.Windows.Forms.Button();
		this.label1 = new System.Windows.Forms.Label();
		this.comboBox1 = new System.Windows.Forms.ComboBox();
		this.checkBoxComment = new System.Windows.Forms.CheckBox();
		this.checkBoxRemoveEmptyLines = new System.Windows.Forms.CheckBox();
		this.panel1 = new System.Windows.Forms.Panel();
		this.button2 = new System.Windows.Forms.Button();
		this.button5 = new System.Windows.Forms.Button();
		this.button6 = new System.Windows.Forms.Button();
		this.btnRename = new System.Windows.Forms.Button();
		this.btnHighlight = new System.Windows.Forms.Button();
		this.btnInfo = new System.Windows.Forms.Button();
		this.txtDestination = new ICSharpCode.TextEditor.TextEditorControlEx();
		this.txtSource = new ICSharpCode.TextEditor.TextEditorControlEx();
		this.btnStatsDB = new System.Windows.Forms.Button();
		this.tableLayoutPanel1.SuspendLayout();
		this.panel2.SuspendLayout();
		this.panelBtn2.SuspendLayout();
		this.panel1.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanel1
		// 
		this.tableLayoutPanel1.ColumnCount = 2;
		this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
		this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
		this.tableLayoutPanel1.Controls.Add(this.panel2, 1, 0);
		this.tableLayoutPanel1.Controls.Add(this.panel1, 0, 0);
		this.tableLayoutPanel1.Controls.Add(this.txtDestination, 1, 1);
		this.tableLayoutPanel1.Controls.Add(this.txtSource, 0, 1);
		this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanel1.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanel1.Name = "tableLayoutPanel1";
		this.tableLayoutPanel1.RowCount = 3;
		this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 58F));
		this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanel1.Size = new System.Drawing.Size(1282, 645);
		this.tableLayoutPanel1.TabIndex = 0;
		// 
		// panel2
		// 
		this.panel2.Controls.Add(this.panelBtn2);
		this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
		this.panel2.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.panel2.Location = new System.Drawing.Point(644, 3);
		this.panel2.Name = "panel2";
		this.panel2.Size = new System.Drawing.Size(635, 52);
		this.panel2.TabIndex = 3;
		// 
		// panelBtn2
		// 
		this.panelBtn2.AutoSize = true;
		this.panelBtn2.Controls.Add(this.checkBoxCompressSubName);
		this.panelBtn2.Controls.Add(this.checkBoxCompressVariables);
		this.panelBtn2.Controls.Add(this.button4);
		this.panelBtn2.Controls.Add(this.button3);
		this.panelBtn2.Controls.Add(this.label1);
		this.panelBtn2.Controls.Add(this.comboBox1);
		this.panelBtn2.Controls.Add(this.checkBoxComment);
		this.panelBtn2.Controls.Add(this.checkBoxRemoveEmptyLines);
		this.panelBtn2.Dock = System.Windows.Forms.DockStyle.Fill;
		this.panelBtn2.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.panelBtn2.Location = new System.Drawing.Point(0, 0);
		this.panelBtn2.Name = "panelBtn2";
		this.panelBtn2.Size = new System.Drawing.Size(635, 52);
		this.panelBtn2.TabIndex = 2;
		this.panelBtn2.TabStop = false;
		// 
		// checkBoxCompressSubName
		// 
		this.checkBoxCompressSubName.AutoSize = true;
		this.checkBoxCompressSubName.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.checkBoxCompressSubName.ForeColor = System.Drawing.Color.Red;
		this.checkBoxCompressSubName.Location = new System.Drawing.Point(541, 17);
		this.checkBoxCompressSubName.Name = "checkBoxCompressSubName";
		this.checkBoxCompressSubName.Size = new System.Drawing.Size(77, 25);
		this.checkBoxCompressSubName.TabIndex = 11;
		this.checkBoxCompressSubName.Text = "Proc";
		this.checkBoxCompressSubName.UseVisualStyleBackColor = true;
		this.checkBoxCompressSubName.CheckedChanged += new System.EventHandler(this.checkBoxCompressSubName_CheckedChanged);
		// 
		// checkBoxCompressVariables
		// 
		this.checkBoxCompressVariables.AutoSize = true;
		this.checkBoxCompressVariables.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.checkBoxCompressVariables.ForeColor = System.Drawing.Color.Red;
		this.checkBoxCompressVariables.Location = new System.Drawing.Point(464, 17);
		this.checkBoxCompressVariables.Name = "checkBoxCompressVariables";
		this.checkBoxCompressVariables.Size = new System.Drawing.Size(77, 25);
		this.checkBoxCompressVariables.TabIndex = 10;
		this.checkBoxCompressVariables.Text = "var";
		this.checkBoxCompressVariables.UseVisualStyleBackColor = true;
		this.checkBoxCompressVariables.CheckedChanged += new System.EventHandler(this.checkBoxCompressVariables_CheckedChanged);
		// 
		// button4
		// 
		this.button4.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.button4.Location = new System.Drawing.Point(228, 11);
		this.button4.Name = "button4";
		this.button4.Size = new System.Drawing.Size(60, 35);
		this.button4.TabIndex = 9;
		this.button4.Text = "Open";
		this.button4.UseVisualStyleBackColor = true;
		this.button4.Click += new System.EventHandler(this.button4_Click);
		// 
		// button3
		// 
		this.button3.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.button3.Location = new System.Drawing.Point(163, 10);
		this.button3.Name = "button3";
		this.button3.Size = new System.Drawing.Size(60, 35);
		this.button3.TabIndex = 8;
		this.button3.Text = "复原";
		this.button3.UseVisualStyleBackColor = true;
		this.button3.Click += new System.EventHandler(this.button3_Click);
		// 
		// label1
		// 
		this.label1.AutoSize = true;
		this.label1.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.label1.Location = new System.Drawing.Point(115, 17);
		this.label1.Name = "label1";
		this.label1.Size = new System.Drawing.Size(42, 21);
		this.label1.TabIndex = 7;
		this.label1.Text = "mode";
		// 
		// comboBox1
		// 
		this.comboBox1.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.comboBox1.FormattingEnabled = true;
		this.comboBox1.Items.AddRange(new object[] {
									"脚本地图",
									"样式0（类型）",
									"样式1（类型、变量）"});
		this.comboBox1.Location = new System.Drawing.Point(6, 14);
		this.comboBox1.Name = "comboBox1";
		this.comboBox1.Size = new System.Drawing.Size(103, 29);
		this.comboBox1.TabIndex = 6;
		this.comboBox1.SelectedIndexChanged += new System.EventHandler(this.comboBox1_SelectedIndexChanged);
		// 
		// checkBoxComment
		// 
		this.checkBoxComment.AutoSize = true;
		this.checkBoxComment.Checked = true;
		this.checkBoxComment.CheckState = System.Windows.Forms.CheckState.Checked;
		this.checkBoxComment.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.checkBoxComment.Location = new System.Drawing.Point(294, 17);
		this.checkBoxComment.Name = "checkBoxComment";
		this.checkBoxComment.Size = new System.Drawing.Size(77, 25);
		this.checkBoxComment.TabIndex = 5;
		this.checkBoxComment.Text = "cmt";
		this.checkBoxComment.UseVisualStyleBackColor = true;
		this.checkBoxComment.CheckedChanged += new System.EventHandler(this.checkBoxComment_CheckedChanged);
		// 
		// checkBoxRemoveEmptyLines
		// 
		this.checkBoxRemoveEmptyLines.AutoSize = true;
		this.checkBoxRemoveEmptyLines.Checked = true;
		this.checkBoxRemoveEmptyLines.CheckState = System.Windows.Forms.CheckState.Checked;
		this.checkBoxRemoveEmptyLines.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.checkBoxRemoveEmptyLines.Location = new System.Drawing.Point(371, 17);
		this.checkBoxRemoveEmptyLines.Name = "checkBoxRemoveEmptyLines";
		this.checkBoxRemoveEmptyLines.Size = new System.Drawing.Size(93, 25);
		this.checkBoxRemoveEmptyLines.TabIndex = 2;
		this.checkBoxRemoveEmptyLines.Text = "emptyLine";
		this.checkBoxRemoveEmptyLines.UseVisualStyleBackColor = true;
		this.checkBoxRemoveEmptyLines.CheckedChanged += new System.EventHandler(this.checkBoxRemoveEmptyLines_CheckedChanged);
		// 
		// panel1
		// 
		this.panel1.Controls.Add(this.btnStatsDB);
		this.panel1.Controls.Add(this.button2);
		this.panel1.Controls.Add(this.button5);
		this.panel1.Controls.Add(this.button6);
		this.panel1.Controls.Add(this.btnRename);
		this.panel1.Controls.Add(this.btnHighlight);
		this.panel1.Controls.Add(this.btnInfo);
		this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
		this.panel1.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.panel1.Location = new System.Drawing.Point(3, 3);
		this.panel1.Name = "panel1";
		this.panel1.Size = new System.Drawing.Size(635, 52);
		this.panel1.TabIndex = 2;
		// 
		// button2
		// 
		this.button2.Dock = System.Windows.Forms.DockStyle.Right;
		this.button2.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.button2.Location = new System.Drawing.Point(452, 0);
		this.button2.Name = "button2";
		this.button2.Size = new System.Drawing.Size(61, 52);
		this.button2.TabIndex = 7;
		this.button2.Text = "Copy";
		this.button2.UseVisualStyleBackColor = true;
		this.button2.Click += new System.EventHandler(this.button2_Click);
		// 
		// button5
		// 
		this.button5.Dock = System.Windows.Forms.DockStyle.Left;
		this.button5.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.button5.Location = new System.Drawing.Point(120, 0);
		this.button5.Margin = new System.Windows.Forms.Padding(12, 3, 12, 3);
		this.button5.Name = "button5";
		this.button5.Size = new System.Drawing.Size(60, 52);
		this.button5.TabIndex = 6;
		this.button5.Text = "全部";
		this.button5.UseVisualStyleBackColor = true;
		this.button5.Click += new System.EventHandler(this.button5_Click);
		// 
		// button6
		// 
		this.button6.Dock = System.Windows.Forms.DockStyle.Right;
		this.button6.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.button6.Location = new System.Drawing.Point(513, 0);
		this.button6.Name = "button6";
		this.button6.Size = new System.Drawing.Size(61, 52);
		this.button6.TabIndex = 5;
		this.button6.Text = "搜原";
		this.button6.UseVisualStyleBackColor = true;
		this.button6.Click += new System.EventHandler(this.button6_Click);
		// 
		// btnRename
		// 
		this.btnRename.Dock = System.Windows.Forms.DockStyle.Left;
		this.btnRename.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.btnRename.Location = new System.Drawing.Point(60, 0);
		this.btnRename.Margin = new System.Windows.Forms.Padding(12, 3, 12, 3);
		this.btnRename.Name = "btnRename";
		this.btnRename.Size = new System.Drawing.Size(60, 52);
		this.btnRename.TabIndex = 4;
		this.btnRename.Text = "重命名";
		this.btnRename.UseVisualStyleBackColor = true;
		this.btnRename.Click += new System.EventHandler(this.btnRename_Click);
		// 
		// btnHighlight
		// 
		this.btnHighlight.Dock = System.Windows.Forms.DockStyle.Right;
		this.btnHighlight.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.btnHighlight.Location = new System.Drawing.Point(574, 0);
		this.btnHighlight.Name = "btnHighlight";
		this.btnHighlight.Size = new System.Drawing.Size(61, 52);
		this.btnHighlight.TabIndex = 0;
		this.btnHighlight.Text = "高亮";
		this.btnHighlight.UseVisualStyleBackColor = true;
		this.btnHighlight.Click += new System.EventHandler(this.Button1Click);
		// 
		// btnInfo
		// 
		this.btnInfo.Dock = System.Windows.Forms.DockStyle.Left;
		this.btnInfo.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.btnInfo.Location = new System.Drawing.Point(0, 0);
		this.btnInfo.Margin = new System.Windows.Forms.Padding(12, 3, 12, 3);
		this.btnInfo.Name = "btnInfo";
		this.btnInfo.Size = new System.Drawing.Size(60, 52);
		this.btnInfo.TabIndex = 3;
		this.btnInfo.Text = "信息";
		this.btnInfo.UseVisualStyleBackColor = true;
		this.btnInfo.Click += new System.EventHandler(this.btnInfo_Click);
		// 
		// txtDestination
		// 
		this.txtDestination.AutoScroll = true;
		this.txtDestination.BackColor = System.Drawing.Color.White;
		this.txtDestination.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
		this.txtDestination.ContextMenuEnabled = true;
		this.txtDestination.ContextMenuShowDefaultIcons = true;
		this.txtDestination.ContextMenuShowShortCutKeys = true;
		this.txtDestination.ConvertTabsToSpaces = true;
		this.txtDestination.Dock = System.Windows.Forms.DockStyle.Fill;
		this.txtDestination.FoldingStrategy = "XML";
		this.txtDestination.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.txtDestination.LineViewerStyle = ICSharpCode.TextEditor.Document.LineViewerStyle.FullRow;
		this.txtDestination.Location = new System.Drawing.Point(641, 59);
		this.txtDestination.Margin = new System.Windows.Forms.Padding(0, 1, 0, 1);
		this.txtDestination.Name = "txtDestination";
		this.txtDestination.ShowVRuler = false;
		this.txtDestination.Size = new System.Drawing.Size(641, 565);
		this.txtDestination.SyntaxHighlighting = "XML";
		this.txtDestination.TabIndex = 203;
		this.txtDestination.TextChanged += new System.EventHandler(this.txtDestination_TextChanged);
		this.txtDestination.Load += new System.EventHandler(this.txtDestination_Load);
		this.txtDestination.VisibleChanged += new System.EventHandler(this.txtDestination_VisibleChanged);
		// 
		// txtSource
		// 
		this.txtSource.AutoScroll = true;
		this.txtSource.BackColor = System.Drawing.SystemColors.Control;
		this.txtSource.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
		this.txtSource.ContextMenuEnabled = true;
		this.txtSource.ContextMenuShowDefaultIcons = true;
		this.txtSource.ContextMenuShowShortCutKeys = true;
		this.txtSource.ConvertTabsToSpaces = true;
		this.txtSource.Dock = System.Windows.Forms.DockStyle.Fill;
		this.txtSource.FoldingStrategy = "XML";
		this.txtSource.Font = new System.Drawing.Font("Microsoft YaHei", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
		this.txtSource.LineViewerStyle = ICSharpCode.TextEditor.Document.LineViewerStyle.FullRow;
		this.txtSource.Location = new System.Drawing.Point(0, 59);
		this.txtSource.Margin = new System.Windows.Forms.Padding(0, 1, 0, 1);
		this.txtSource.Name = "txtSource";
		this.txtSource.ShowVRuler = false;
		this.txtSource.Size = new System.Drawing.Size(641, 565);
		this.txtSource.SyntaxHighlighting = "XML";
		this.txtSource.TabIndex = 204;
		this.txtSource.TextChanged += new System.EventHandler(this.txtSource_TextChanged);
		this.txtSource.Load += new System.EventHandler(this.txtSource_Load);
		// 
		// btnStatsDB
		// 
		this.btnStatsDB.Dock = System.Windows.Forms.DockStyle.Right;
		this.btnStatsDB.Font = new System.Drawing.Font("Microsoft YaHei", 10F);
		this.btnStatsDB.Location = new System.Drawing.Point(392, 0);
		this.btnStatsDB.Margin = new System.Windows.Forms.Padding(12, 3, 12, 3);
		this.btnStatsDB.Name = "btnStatsDB";
		this.btnStatsDB.Size = new System.Drawing.Size(60, 52);
		this.btnStatsDB.TabIndex = 8;
		this.btnStatsDB.Text = "DataBase";
		this.btnStatsDB.UseVisualStyleBackColor = true;
		this.btnStatsDB.Click += new System.EventHandler(this.btnStatsDB_Click);
		// 
		// CodeCompressorForm
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.ClientSize = new System.Drawing.Size(1282, 645);
		this.Controls.Add(this.tableLayoutPanel1);
		this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
		this.MinimumSize = new System.Drawing.Size(1162, 690);
		this.Name = "TextBoxDisplayCode";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
		this.Text = "VBE-TextShow";
		this.TransparencyKey = System.Drawing.Color.FromArgb(((int)(((byte)(64)))), ((int)(((byte)(0)))), ((int)(((byte)(64)))));
		this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.CodeCompressorForm_FormClosing);
		this.VisibleChanged += new System.EventHandler(this.CodeCompressorForm_VisibleChanged);
		this.tableLayoutPanel1.ResumeLayout(false);
		this.panel2.ResumeLayout(false);
		this.panel2.PerformLayout();
		this.panelBtn2.ResumeLayout(false);
		this.panelBtn2.PerformLayout();
		this.panel1.ResumeLayout(false);
		this.ResumeLayout(false);
	}
	private System.Windows.Forms.GroupBox panelBtn2;
	private System.Windows.Forms.Button btnStatsDB;
	private System.Windows.Forms.CheckBox checkBoxCompressSubName;
	private System.Windows.Forms.CheckBox checkBoxCompressVariables;
	private System.Windows.Forms.Button button6;
	private System.Windows.Forms.Button button5;
	private System.Windows.Forms.Button button4;
	private System.Windows.Forms.Button button3;
	private System.Windows.Forms.Label label1;
	private System.Windows.Forms.Button btnHighlight;
	private System.Windows.Forms.Button btnRename;
	private System.Windows.Forms.Button btnInfo;
	private System.Windows.Forms.Button button2;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
	private System.Windows.Forms.Panel panel2;
	private System.Windows.Forms.Panel panel1;
	private ICSharpCode.TextEditor.TextEditorControlEx txtDestination;
	private ICSharpCode.TextEditor.TextEditorControlEx txtSource;
	private System.Windows.Forms.ComboBox comboBox1;
	private System.Windows.Forms.CheckBox checkBoxComment;
	private System.Windows.Forms.CheckBox checkBoxRemoveEmptyLines;
}
