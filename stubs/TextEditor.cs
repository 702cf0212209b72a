// Stand-in for ICSharpCode.TextEditor's TextEditorControlEx: a plain multi-line text box with the
// members the project's forms set; highlighting and folding are not drawn.
using System;
using System.Windows.Forms;

namespace ICSharpCode.TextEditor
{
    public class TextEditorControlEx : UserControl
    {
        readonly TextBox box = new TextBox { Multiline = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Both, WordWrap = false, AcceptsTab = true };

        public TextEditorControlEx()
        {
            Controls.Add(box);
            box.TextChanged += (s, e) => OnTextChanged(e);
        }

        public override string Text
        {
            get => box.Text;
            set => box.Text = value;
        }

        public void SetTextAndRefresh(string text, bool updateFoldings) => Text = text;
        public void DoFolding() { }
        public bool ContextMenuEnabled { get; set; }
        public bool ContextMenuShowDefaultIcons { get; set; }
        public bool ContextMenuShowShortCutKeys { get; set; }
        public bool ConvertTabsToSpaces { get; set; }
        public string FoldingStrategy { get; set; }
        public Document.LineViewerStyle LineViewerStyle { get; set; }
        public bool ShowVRuler { get; set; }
        public string SyntaxHighlighting { get; set; }
    }
}

namespace ICSharpCode.TextEditor.Document
{
    public enum LineViewerStyle { FullRow }
}
