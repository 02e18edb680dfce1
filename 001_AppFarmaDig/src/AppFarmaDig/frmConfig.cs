/*
 * Settings dialog whose OK button collects the six fields into a ConfigDTO, serializes it to JSON
 * in jsConfig and closes the form.
 */
using AppFarmaDig.BLL;
using AppFarmaDig.DTO;
using System;
using System.Windows.Forms;

namespace AppFarmaDig
{
    public partial class frmConfig : Form
    {
        /// <summary>
        /// Stays "" unless OK was pressed, so a caller can tell a dialog closed without OK from a
        /// saved one.
        /// </summary>
        public string jsConfig = "";

        public frmConfig()
        {
            InitializeComponent();
        }

        private void BtnOk_Click(object sender, EventArgs e)
        {
            var config = new ConfigDTO
            {
                LoginCliente = TxtLogin.Text,
                SenhaCliente = TxtSenha.Text,
                NomeCliente = TxtNome.Text,
                Endpoint = TxtEndpoint.Text,
                Servidor = TxtServidor.Text,
                DescontoClasse = ChkDescontoClasse.Checked
            };
            jsConfig = new JsonSerialize().ConverteObjectParaJSon<ConfigDTO>(config);
            Close();
        }
    }
}
