/*
 * Borderless line-number gutter shown beside a VBA code pane. The constructor reparents the form
 * to the editor's parent window, sizes rows from the pane's visible line count, and fills an
 * owner-drawn list with numbers. Afterwards callers keep it aligned through
 * SyncLineNumbersToEditor, SyncSelectionToEditor and RefreshLineNumbers, and the scroll timer
 * polls the pane's TopLine on each tick. The header text box takes a line number and jumps the
 * pane there on Enter. Row height, list top and the shared static FormWidth are the state these
 * methods keep in step.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using FreeControls;
using VBACodeAssistantPro;

/// <summary>
/// 显示在VBA代码窗口旁边的行号窗体
/// </summary>
internal sealed partial class LineNumberForm : Form
{
    /// <summary>
    /// Pixel height of every list row; MeasureItem gives it to each item, so numbers line up with
    /// code rows only while it matches the editor's line height.
    /// </summary>
    private int lineHeight;
    /// <summary>
    /// Y offset where the list starts, below the header panel that holds the text box.
    /// </summary>
    private int listTop;
    /// <summary>
    /// Measured width of the sample text in the list font; the form is widened when this does not
    /// fit.
    /// </summary>
    private int textWidth;
    private IContainer components;
    private Timer scrollTimer;
    private MyListBox lineList;
    private Panel headerPanel;
    private TextBox lineTextBox;

    /// <summary>
    /// Static, so the width last set by any instance is shared by all; it is 10 until SetFormWidth
    /// runs.
    /// </summary>
    internal static int FormWidth = 10;

    /// <summary>
    /// Only builds the controls; it does no reparenting, sizing or filling of numbers.
    /// </summary>
    internal LineNumberForm()
    {
        InitializeComponent();
    }

    internal LineNumberForm(IntPtr editorHandle)
    {
        InitializeComponent();
        // Making the form a child of the editor's parent puts it inside the same window as the
        // code pane rather than as a separate top-level window.
        IntPtr parentHandle = WindowNative.GetParent(editorHandle);
        WindowNative.SetParent(this.Handle, parentHandle);
        this.StartPosition = FormStartPosition.Manual;
        lineList.Enabled = false;
        headerPanel.BackColor = lineList.BackColor;
        lineList.Font = new Font(StringTable.GetString(523241414), (float)AppContext.GetInstance().Settings.GetEditorConfig().GetFontSize());
        lineTextBox.Font = lineList.Font;
        // OwnerDrawVariable makes the list raise MeasureItem for each item, which lets lineHeight
        // set the row height instead of the font.
        lineList.DrawMode = DrawMode.OwnerDrawVariable;
        lineList.DrawItem += new DrawItemEventHandler(LineList_DrawItem);
        lineList.HorizontalScrollbar = false;
        lineList.MeasureItem += new MeasureItemEventHandler(LineList_MeasureItem);
        SetFormWidth(45);
        this.Height = 5000;

        WindowNative.Rect rect = default(WindowNative.Rect);
        WindowNative.GetClientRect(parentHandle, out rect);
        WindowNative.GetClientRect(editorHandle, out rect);
        VBEHelper.GetInstance(null).GetActiveVBProject();
        int visibleLines = VBEHelper.GetInstance(null).GetActiveCodePane().CountOfVisibleLines;
        // Row height is the editor client height less 50 pixels, divided by the visible line
        // count; for example 650 px and 30 lines give 20 px. Math.Max keeps a zero count from
        // dividing by zero.
        lineHeight = (rect.Bottom - rect.Top - 50) / Math.Max(visibleLines, 1);

        headerPanel.Dock = DockStyle.None;
        lineList.Dock = DockStyle.None;
        headerPanel.Top = 0;
        // listTop is still 0 in a new form, so this branch runs and places the list at the height
        // handleInfo.获取顶部高度() returns.
        if (listTop == 0)
        {
            WindowHandleInfo handleInfo = new WindowHandleInfo(editorHandle);
            SetListTop(handleInfo.获取顶部高度());
        }

        // The sample string is measured in the list font: if it is taller than a row the font
        // shrinks by 2 points, and if it is wider than the list the form widens to text width plus
        // 20.
        Graphics graphics = lineList.CreateGraphics();
        Point textSize = MeasureText(graphics, StringTable.GetString(523271013), lineList.Font);
        graphics.Dispose();
        textWidth = textSize.X;
        if (textSize.Y > lineHeight)
        {
            lineList.Font = new Font(lineList.Font.FontFamily, lineList.Font.Size - 2f);
        }
        if (textWidth > lineList.Width)
        {
            SetFormWidth(textWidth + 20);
        }
        lineTextBox.Font = lineList.Font;

        lineList.Items.Clear();
        lineList.BeginUpdate();
        // Starts with the numbers 1 to 99; SyncLineNumbersToEditor appends more once the pane
        // scrolls past them.
        for (int line = 1; line < 100; line++)
        {
            lineList.Items.Add(line.ToString(StringTable.GetString(523270808)));
        }
        lineList.EndUpdate();

        this.Visible = true;
        // Standard Win32 SetWindowPos call with HWND_TOPMOST (-1) and flags SWP_NOSIZE |
        // SWP_NOMOVE (3), which keeps the form above other windows without changing its size or
        // position.
        WIN32.WIN32API.SetWindowPos(this.Handle, (IntPtr)(-1), 0, 0, 0, 0, 3u);
        this.Invalidate();
    }

    internal int GetListTop()
    {
        return listTop;
    }

    /// <summary>
    /// The header runs from y=4 down to the list top, and the list fills the rest of the form less
    /// 1 pixel; for example top 30 on the 5000-px form gives a 26-px header and a 4973-px list.
    /// </summary>
    internal void SetListTop(int top)
    {
        listTop = top;
        headerPanel.Top = 4;
        headerPanel.Height = listTop - 4;
        lineList.Top = listTop;
        lineList.Height = this.Height - headerPanel.Height - 1;
    }

    /// <summary>
    /// Also writes the static FormWidth, so code outside this instance sees the new width; both
    /// child controls are kept 1 pixel narrower than the form.
    /// </summary>
    internal void SetFormWidth(int width)
    {
        FormWidth = width;
        this.Width = FormWidth;
        headerPanel.Width = FormWidth - 1;
        lineList.Width = FormWidth - 1;
    }

    internal void SetFontSize(int size)
    {
        // Only the list font changes; row height still comes from lineHeight, so larger text does
        // not grow the rows.
        lineList.Font = new Font(lineList.Font.FontFamily, size);
        this.Refresh();
    }

    /// <summary>
    /// 按光标高度重新生成行号
    /// </summary>
    internal void RefreshLineNumbers()
    {
        // The caret height is taken as the editor's current line height; a zero height, or one
        // equal to the current value, leaves the list alone.
        WindowNative.Rect caretRect = WindowNative.GetGuiCaretRect();
        int caretHeight = caretRect.Bottom - caretRect.Top;
        if (caretHeight > 0 && caretHeight != lineHeight)
        {
            lineHeight = caretHeight;
            // Items are rebuilt with the same count so that MeasureItem runs again with the new
            // height; the numbers themselves do not change.
            int itemCount = lineList.Items.Count;
            lineList.Items.Clear();
            lineList.BeginUpdate();
            for (int line = 1; line <= itemCount; line++)
            {
                lineList.Items.Add(line.ToString(StringTable.GetString(523270808)));
            }
            lineList.EndUpdate();
        }
    }

    /// <summary>
    /// Stopping before starting makes the timer's interval count again from now.
    /// </summary>
    internal void RestartTimer()
    {
        scrollTimer.Stop();
        scrollTimer.Start();
    }

    internal void StopTimer()
    {
        scrollTimer.Stop();
    }

    private void LineList_MeasureItem(object sender, MeasureItemEventArgs e)
    {
        e.ItemHeight = lineHeight;
    }

    private void LineList_DrawItem(object sender, DrawItemEventArgs e)
    {
        e.DrawBackground();
        e.DrawFocusRectangle();
        StringFormat format = new StringFormat();
        format.Alignment = StringAlignment.Center;
        format.LineAlignment = StringAlignment.Center;
        Font font = e.Font;
        if (e.Index >= 9999)
        {
            font = new Font(font.FontFamily, font.Size - 2f);
        }
        SolidBrush brush = new SolidBrush(e.ForeColor);
        e.Graphics.DrawString(lineList.Items[e.Index].ToString(), font, brush, e.Bounds, format);
        brush.Dispose();
        format.Dispose();
        if (font != e.Font) font.Dispose();
    }

    /// <summary>
    /// Measures the drawn bounds of the whole string, trailing spaces included, inside a 1000×1000
    /// layout box; an empty string returns (0,0) without measuring.
    /// </summary>
    protected Point MeasureText(Graphics graphics, string text, Font font)
    {
        if (text == string.Empty)
        {
            return new Point(0, 0);
        }
        StringFormat format = new StringFormat(StringFormat.GenericDefault);
        RectangleF bounds = new RectangleF(0f, 0f, 1000f, 1000f);
        CharacterRange[] ranges = new CharacterRange[] { new CharacterRange(0, text.Length) };
        format.SetMeasurableCharacterRanges(ranges);
        format.FormatFlags = StringFormatFlags.MeasureTrailingSpaces;
        bounds = graphics.MeasureCharacterRanges(text, font, bounds, format)[0].GetBounds(graphics);
        return new Point((int)bounds.Width, (int)bounds.Height);
    }

    /// <summary>
    /// 行号列表跟随代码窗口滚动
    /// </summary>
    internal void SyncLineNumbersToEditor()
    {
        try
        {
            VBEHelper.GetInstance(null).GetActiveVBProject();
            CodePane codePane = VBEHelper.GetInstance(null).GetActiveCodePane();
            // TopLine counts from 1 and TopIndex from 0, hence the -1.
            int topLine = codePane.TopLine;
            if (lineList.TopIndex != topLine - 1)
            {
                lineList.TopIndex = topLine - 1;
                // If the list could not scroll that far it has too few items, so numbers are
                // appended. Both i and lastNumber rise on each pass, so the bound shrinks as the
                // list grows. For example, with 99 items and 500 code lines the loop runs 700
                // times and adds 100 through 799.
                if (lineList.TopIndex < topLine - 1)
                {
                    int lastNumber = lineList.Items.Count;
                    lineList.BeginUpdate();
                    for (int i = 1; i < codePane.CodeModule.CountOfLines - lastNumber + 1000; i++)
                    {
                        lastNumber++;
                        lineList.Items.Add(lastNumber.ToString(StringTable.GetString(523270808)));
                    }
                    lineList.EndUpdate();
                    lineList.Refresh();
                }
            }
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// 行号列表选中代码窗口的当前行
    /// </summary>
    internal void SyncSelectionToEditor()
    {
        try
        {
            VBEHelper.GetInstance(null).GetActiveVBProject();
            VBEHelper.SelectionState.Refresh();
            int line = VBEHelper.SelectionState.EndLine;
            if (VBEHelper.SelectionState.EndColumn == 1 && line > VBEHelper.SelectionState.StartLine)
            {
                line--;
            }
            if (lineList.SelectedIndex != line - 1)
            {
                // Highlights the row and copies the number into the header text box.
                lineList.SelectedIndex = line - 1;
                lineTextBox.Text = line.ToString(StringTable.GetString(523270808));
            }
        }
        catch (Exception)
        {
        }
    }

    private void ScrollTimer_Tick(object sender, EventArgs e)
    {
        // The timer stops for the tick and starts again after it, even when reading the pane
        // throws, so ticks never overlap and polling goes on.
        scrollTimer.Stop();
        try
        {
            VBEHelper.GetInstance(null).GetActiveVBProject();
            int topLine = VBEHelper.GetInstance(null).GetActiveCodePane().TopLine;
            if (lineList.TopIndex != topLine - 1)
            {
                lineList.TopIndex = topLine - 1;
            }
        }
        catch (Exception)
        {
        }
        scrollTimer.Start();
    }

    private void LineNumberForm_Paint(object sender, PaintEventArgs e)
    {
        // Draws a 3-px gray line at x = Width along the gutter's right side.
        using (Pen pen = new Pen(Color.Gray, 3f))
            e.Graphics.DrawLine(pen, this.Width, 0, this.Width, this.Height);
    }

    private void LineTextBox_KeyDown(object sender, KeyEventArgs e)
    {
    }

    private void LineTextBox_TextChanged(object sender, EventArgs e)
    {
    }

    private void LineTextBox_KeyPress(object sender, KeyPressEventArgs e)
    {
        // Only digits, backspace and '.' reach the box; the Enter character is swallowed as well,
        // and KeyUp acts on the Enter key instead.
        if ((e.KeyChar < '0' || e.KeyChar > '9') && e.KeyChar != '\b' && e.KeyChar != '.')
        {
            e.Handled = true;
        }
        if (e.KeyChar == '\r')
        {
            e.Handled = true;
        }
    }

    /// <summary>
    /// 回车后跳转到输入的行号
    /// </summary>
    private void LineTextBox_KeyUp(object sender, KeyEventArgs e)
    {
        if (e.KeyCode == Keys.Return)
        {
            try
            {
                VBEHelper.GetInstance(null).GetActiveVBProject();
                CodePane codePane = VBEHelper.GetInstance(null).GetActiveCodePane();
                // Empty text or text with '.' makes int.Parse throw, and the catch turns the Enter
                // into a no-op.
                int line = int.Parse(lineTextBox.Text);
                // Scrolls the pane so the line is at the top, focuses the code window, puts the
                // caret at column 1 of that line, then updates the highlight.
                codePane.TopLine = line;
                codePane.Window.SetFocus();
                codePane.SetSelection(line, 1, line, 1);
                this.SyncSelectionToEditor();
            }
            catch (Exception)
            {
            }
        }
    }

    private void LineTextBox_Enter(object sender, EventArgs e)
    {
    }

    private void LineTextBox_MouseEnter(object sender, EventArgs e)
    {
    }

    private void LineTextBox_MouseDown(object sender, MouseEventArgs e)
    {
        // BeginInvoke queues closure.Run, so it runs after the current mouse message has been
        // handled.
        MouseDownClosure closure = new MouseDownClosure();
        closure.Sender = sender;
        this.BeginInvoke(new Action(closure.Run));
    }

    private void LineTextBox_MouseUp(object sender, MouseEventArgs e)
    {
        // Queued the same way as in MouseDown, after the current message.
        MouseUpClosure closure = new MouseUpClosure();
        closure.Sender = sender;
        this.BeginInvoke(new Action(closure.Run));
    }

    private void LineList_MouseDown(object sender, MouseEventArgs e)
    {
    }

    protected override void Dispose(bool disposing)
    {
        // Disposing the designer container also disposes scrollTimer, which it owns.
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        this.components = new Container();
        this.scrollTimer = new Timer(this.components);
        this.headerPanel = new Panel();
        this.lineTextBox = new TextBox();
        this.lineList = new MyListBox();
        this.headerPanel.SuspendLayout();
        this.SuspendLayout();
        // 
        // scrollTimer
        // 
        this.scrollTimer.Tick += new EventHandler(this.ScrollTimer_Tick);
        // 
        // headerPanel
        // 
        this.headerPanel.BackColor = SystemColors.Menu;
        this.headerPanel.Controls.Add(this.lineTextBox);
        this.headerPanel.Dock = DockStyle.Top;
        this.headerPanel.Location = new Point(0, 0);
        this.headerPanel.Margin = new Padding(0);
        this.headerPanel.Name = StringTable.GetString(523240908);
        this.headerPanel.Size = new Size(109, 30);
        this.headerPanel.TabIndex = 3;
        // 
        // lineTextBox
        // 
        this.lineTextBox.BorderStyle = BorderStyle.None;
        this.lineTextBox.Dock = DockStyle.Fill;
        this.lineTextBox.Font = new Font(StringTable.GetString(523241414), 10.64348f, FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
        this.lineTextBox.ForeColor = Color.FromArgb(0, 0, 64);
        this.lineTextBox.Location = new Point(0, 0);
        this.lineTextBox.Margin = new Padding(0);
        this.lineTextBox.Name = StringTable.GetString(523271155);
        this.lineTextBox.Size = new Size(109, 23);
        this.lineTextBox.TabIndex = 0;
        this.lineTextBox.TextAlign = HorizontalAlignment.Center;
        this.lineTextBox.WordWrap = false;
        this.lineTextBox.TextChanged += new EventHandler(this.LineTextBox_TextChanged);
        this.lineTextBox.Enter += new EventHandler(this.LineTextBox_Enter);
        this.lineTextBox.KeyDown += new KeyEventHandler(this.LineTextBox_KeyDown);
        this.lineTextBox.KeyPress += new KeyPressEventHandler(this.LineTextBox_KeyPress);
        this.lineTextBox.KeyUp += new KeyEventHandler(this.LineTextBox_KeyUp);
        this.lineTextBox.MouseDown += new MouseEventHandler(this.LineTextBox_MouseDown);
        this.lineTextBox.MouseEnter += new EventHandler(this.LineTextBox_MouseEnter);
        this.lineTextBox.MouseUp += new MouseEventHandler(this.LineTextBox_MouseUp);
        // 
        // lineList
        // 
        this.lineList.BackColor = SystemColors.Menu;
        this.lineList.BorderStyle = BorderStyle.None;
        this.lineList.Font = new Font(StringTable.GetString(523249575), 10.01739f, FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
        this.lineList.ForeColor = Color.DimGray;
        this.lineList.FormattingEnabled = true;
        this.lineList.ItemHeight = 16;
        this.lineList.Items.AddRange(new object[] {
            StringTable.GetString(523240514),
            StringTable.GetString(523270801),
            StringTable.GetString(523270793)});
        this.lineList.Location = new Point(0, 33);
        this.lineList.Margin = new Padding(0);
        this.lineList.Name = StringTable.GetString(523270785);
        this.lineList.ShowScrollbar = false;
        this.lineList.Size = new Size(109, 448);
        this.lineList.TabIndex = 2;
        this.lineList.TabStop = false;
        this.lineList.UseTabStops = false;
        this.lineList.MouseDown += new MouseEventHandler(this.LineList_MouseDown);
        // 
        // LineNumberForm
        // 
        this.AutoScaleDimensions = new SizeF(7F, 14F);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(109, 481);
        this.Controls.Add(this.headerPanel);
        this.Controls.Add(this.lineList);
        this.FormBorderStyle = FormBorderStyle.None;
        this.Name = StringTable.GetString(523270832);
        this.Text = StringTable.GetString(523270819);
        this.Paint += new PaintEventHandler(this.LineNumberForm_Paint);
        this.headerPanel.ResumeLayout(false);
        this.headerPanel.PerformLayout();
        this.ResumeLayout(false);
    }

    private sealed partial class MouseDownClosure
    {
        /// <summary>
        /// Sender of the mouse event, stored for Run.
        /// </summary>
        public object Sender;
    }

    private sealed partial class MouseUpClosure
    {
        public object Sender;
    }
}
