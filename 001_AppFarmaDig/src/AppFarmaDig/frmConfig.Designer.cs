namespace AppFarmaDig
{
    using System.ComponentModel;
    using System.Windows.Forms;

    public partial class frmConfig : Form
    {
        private IContainer components = null;
        private Label LblLogin;
        internal TextBox TxtLogin;
        private Label LblSenha;
        internal TextBox TxtSenha;
        private Label LblNome;
        internal TextBox TxtNome;
        private Label LblEndpoint;
        internal TextBox TxtEndpoint;
        private Label LblServidor;
        internal TextBox TxtServidor;
        internal CheckBox ChkDescontoClasse;
        internal Button BtnOk;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.LblLogin = new System.Windows.Forms.Label();
            this.TxtLogin = new System.Windows.Forms.TextBox();
            this.LblSenha = new System.Windows.Forms.Label();
            this.TxtSenha = new System.Windows.Forms.TextBox();
            this.LblNome = new System.Windows.Forms.Label();
            this.TxtNome = new System.Windows.Forms.TextBox();
            this.LblEndpoint = new System.Windows.Forms.Label();
            this.TxtEndpoint = new System.Windows.Forms.TextBox();
            this.LblServidor = new System.Windows.Forms.Label();
            this.TxtServidor = new System.Windows.Forms.TextBox();
            this.ChkDescontoClasse = new System.Windows.Forms.CheckBox();
            this.BtnOk = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // LblLogin
            // 
            this.LblLogin.AutoSize = true;
            this.LblLogin.Location = new System.Drawing.Point(12, 15);
            this.LblLogin.Name = "LblLogin";
            this.LblLogin.TabIndex = 0;
            this.LblLogin.Text = "Login:";
            // 
            // TxtLogin
            // 
            this.TxtLogin.Location = new System.Drawing.Point(80, 12);
            this.TxtLogin.Name = "TxtLogin";
            this.TxtLogin.Size = new System.Drawing.Size(260, 20);
            this.TxtLogin.TabIndex = 1;
            // 
            // LblSenha
            // 
            this.LblSenha.AutoSize = true;
            this.LblSenha.Location = new System.Drawing.Point(12, 41);
            this.LblSenha.Name = "LblSenha";
            this.LblSenha.TabIndex = 2;
            this.LblSenha.Text = "Senha:";
            // 
            // TxtSenha
            // 
            this.TxtSenha.Location = new System.Drawing.Point(80, 38);
            this.TxtSenha.Name = "TxtSenha";
            this.TxtSenha.PasswordChar = '*';
            this.TxtSenha.Size = new System.Drawing.Size(260, 20);
            this.TxtSenha.TabIndex = 3;
            // 
            // LblNome
            // 
            this.LblNome.AutoSize = true;
            this.LblNome.Location = new System.Drawing.Point(12, 67);
            this.LblNome.Name = "LblNome";
            this.LblNome.TabIndex = 4;
            this.LblNome.Text = "Nome:";
            // 
            // TxtNome
            // 
            this.TxtNome.Location = new System.Drawing.Point(80, 64);
            this.TxtNome.Name = "TxtNome";
            this.TxtNome.Size = new System.Drawing.Size(260, 20);
            this.TxtNome.TabIndex = 5;
            // 
            // LblEndpoint
            // 
            this.LblEndpoint.AutoSize = true;
            this.LblEndpoint.Location = new System.Drawing.Point(12, 93);
            this.LblEndpoint.Name = "LblEndpoint";
            this.LblEndpoint.TabIndex = 6;
            this.LblEndpoint.Text = "Endpoint:";
            // 
            // TxtEndpoint
            // 
            this.TxtEndpoint.Location = new System.Drawing.Point(80, 90);
            this.TxtEndpoint.Name = "TxtEndpoint";
            this.TxtEndpoint.Size = new System.Drawing.Size(260, 20);
            this.TxtEndpoint.TabIndex = 7;
            // 
            // LblServidor
            // 
            this.LblServidor.AutoSize = true;
            this.LblServidor.Location = new System.Drawing.Point(12, 119);
            this.LblServidor.Name = "LblServidor";
            this.LblServidor.TabIndex = 8;
            this.LblServidor.Text = "Servidor:";
            // 
            // TxtServidor
            // 
            this.TxtServidor.Location = new System.Drawing.Point(80, 116);
            this.TxtServidor.Name = "TxtServidor";
            this.TxtServidor.Size = new System.Drawing.Size(260, 20);
            this.TxtServidor.TabIndex = 9;
            // 
            // ChkDescontoClasse
            // 
            this.ChkDescontoClasse.AutoSize = true;
            this.ChkDescontoClasse.Location = new System.Drawing.Point(80, 142);
            this.ChkDescontoClasse.Name = "ChkDescontoClasse";
            this.ChkDescontoClasse.TabIndex = 10;
            this.ChkDescontoClasse.Text = "Desconto da Classe";
            this.ChkDescontoClasse.UseVisualStyleBackColor = true;
            // 
            // BtnOk
            // 
            this.BtnOk.Location = new System.Drawing.Point(265, 168);
            this.BtnOk.Name = "BtnOk";
            this.BtnOk.Size = new System.Drawing.Size(75, 23);
            this.BtnOk.TabIndex = 11;
            this.BtnOk.Text = "OK";
            this.BtnOk.UseVisualStyleBackColor = true;
            this.BtnOk.Click += new System.EventHandler(this.BtnOk_Click);
            // 
            // frmConfig
            // 
            this.AcceptButton = this.BtnOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(354, 203);
            this.Controls.Add(this.LblLogin);
            this.Controls.Add(this.TxtLogin);
            this.Controls.Add(this.LblSenha);
            this.Controls.Add(this.TxtSenha);
            this.Controls.Add(this.LblNome);
            this.Controls.Add(this.TxtNome);
            this.Controls.Add(this.LblEndpoint);
            this.Controls.Add(this.TxtEndpoint);
            this.Controls.Add(this.LblServidor);
            this.Controls.Add(this.TxtServidor);
            this.Controls.Add(this.ChkDescontoClasse);
            this.Controls.Add(this.BtnOk);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmConfig";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Configurações - Farmácia Digital";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
