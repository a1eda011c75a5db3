using System;
using System.Windows.Forms;

namespace ValmeNix
{
    /// <summary>
    /// Lets the user choose the common folder by its path. On OK, CommonFolder is that folder's project id, or 0 when
    /// there is no such folder.
    /// </summary>
    public class SetCommonFolderDlg : Form
    {
        private readonly Label m_lblCurrent = new Label {Dock = DockStyle.Top};
        private readonly TextBox m_txtFolder = new TextBox {Dock = DockStyle.Top};

        public int CommonFolder { get; set; }

        public SetCommonFolderDlg()
        {
            Text = "Set Common Folder";
            Button btnOK = new Button {Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK};
            Button btnCancel = new Button {Text = "Cancel", Dock = DockStyle.Bottom, DialogResult = DialogResult.Cancel};
            btnOK.Click += (sender, e) => CommonFolder = PWWrapper.GetProjectIdFromNamePath(m_txtFolder.Text);
            Controls.AddRange(new Control[] {m_txtFolder, m_lblCurrent, btnOK, btnCancel});
            AcceptButton = btnOK;
            CancelButton = btnCancel;
        }

        protected override void OnLoad(EventArgs e)
        {
            m_txtFolder.Text = CommonFolder > 0 ? PWWrapper.GetProjectNamePath2(CommonFolder) : "";
            m_lblCurrent.Text = "Common folder: " + (CommonFolder > 0 ? m_txtFolder.Text : "(none)");
            base.OnLoad(e);
        }
    }
}
