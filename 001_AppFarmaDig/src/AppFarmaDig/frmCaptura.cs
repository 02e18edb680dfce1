/*
 * Password prompt whose OK button, which is also its accept button, leaves the typed text in Tag
 * and closes the form.
 */
using System;
using System.Windows.Forms;

namespace AppFarmaDig
{
    public partial class frmCaptura : Form
    {
        public frmCaptura()
        {
            InitializeComponent();
        }

        private void BtnOk_Click(object sender, EventArgs e)
        {
            Tag = TxtSenha.Text;
            Close();
        }
    }
}
