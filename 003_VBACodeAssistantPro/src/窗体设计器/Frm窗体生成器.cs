using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace VBACodeAssistantPro.窗体设计器
{
    /// <summary>
    /// The form designer: builds a UserForm in the active project from the cells selected in the
    /// running spreadsheet program, by the settings workbook Database.xls in the add-in's database
    /// folder (UserFormDesigner).
    /// </summary>
    internal sealed class Frm窗体生成器 : Form
    {
        private readonly Button build = new Button { Text = "生成新窗体", Dock = DockStyle.Fill };

        public Frm窗体生成器()
        {
            Text = "窗体设计器";
            Size = new Size(240, 100);
            Controls.Add(build);
            build.Click += (s, e) => Build();
        }

        private void Build()
        {
            var designer = new UserFormDesigner.UserFormDesigner(AppConstants.DefaultDbDirectory);
            designer.生成新窗体(VBEHelper.GetInstance(null).GetActiveVBProject());
            designer.Quit();
        }
    }
}
