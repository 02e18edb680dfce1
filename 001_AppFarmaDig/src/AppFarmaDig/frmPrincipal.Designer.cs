namespace AppFarmaDig
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    using AppFarmaDig.BLL;
    using AppFarmaDig.DTO;

    public partial class frmPrincipal : Form
    {
        private IContainer components = null;
        internal Panel Panel1;
        internal Label Bola10;
        internal Label Bola9;
        internal Label Bola7;
        internal Label Bola8;
        internal Label Bola2;
        internal Label Bola3;
        internal Label Bola4;
        internal Label Bola5;
        internal Label Bola6;
        internal Label Bola1;
        internal NotifyIcon NotifyIcon1;
        internal ContextMenuStrip ContextMenuStrip1;
        internal ToolStripMenuItem MnuVisualizar;
        internal ToolStripSeparator ToolStripSeparator1;
        internal Timer Timer1;
        private PictureBox pictureBox1;
        private Label label1;
        private ToolStripMenuItem MnuAtualizar;
        private ToolStripSeparator toolStripSeparator2;
        internal ToolStripMenuItem MnuFechar;
        public Label LblInfo;
        public Label lblpedido;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.NotifyIcon1.Dispose();
                this.components.Dispose();

            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPrincipal));
            this.Panel1 = new System.Windows.Forms.Panel();
            this.lblpedido = new System.Windows.Forms.Label();
            this.LblInfo = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.label1 = new System.Windows.Forms.Label();
            this.Bola10 = new System.Windows.Forms.Label();
            this.Bola9 = new System.Windows.Forms.Label();
            this.Bola7 = new System.Windows.Forms.Label();
            this.Bola8 = new System.Windows.Forms.Label();
            this.Bola2 = new System.Windows.Forms.Label();
            this.Bola3 = new System.Windows.Forms.Label();
            this.Bola4 = new System.Windows.Forms.Label();
            this.Bola5 = new System.Windows.Forms.Label();
            this.Bola6 = new System.Windows.Forms.Label();
            this.Bola1 = new System.Windows.Forms.Label();
            this.NotifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.ContextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.MnuVisualizar = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.MnuAtualizar = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.MnuFechar = new System.Windows.Forms.ToolStripMenuItem();
            this.Timer1 = new System.Windows.Forms.Timer(this.components);
            this.Panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.ContextMenuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // Panel1
            // 
            this.Panel1.BackColor = System.Drawing.Color.White;
            this.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Panel1.Controls.Add(this.lblpedido);
            this.Panel1.Controls.Add(this.LblInfo);
            this.Panel1.Controls.Add(this.pictureBox1);
            this.Panel1.Controls.Add(this.label1);
            this.Panel1.Controls.Add(this.Bola10);
            this.Panel1.Controls.Add(this.Bola9);
            this.Panel1.Controls.Add(this.Bola7);
            this.Panel1.Controls.Add(this.Bola8);
            this.Panel1.Controls.Add(this.Bola2);
            this.Panel1.Controls.Add(this.Bola3);
            this.Panel1.Controls.Add(this.Bola4);
            this.Panel1.Controls.Add(this.Bola5);
            this.Panel1.Controls.Add(this.Bola6);
            this.Panel1.Controls.Add(this.Bola1);
            this.Panel1.Location = new System.Drawing.Point(17, 15);
            this.Panel1.Name = "Panel1";
            this.Panel1.Size = new System.Drawing.Size(344, 124);
            this.Panel1.TabIndex = 4;
            // 
            // lblpedido
            // 
            this.lblpedido.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblpedido.BackColor = System.Drawing.Color.Transparent;
            this.lblpedido.Font = new System.Drawing.Font("Verdana", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblpedido.ForeColor = System.Drawing.Color.Navy;
            this.lblpedido.ImageAlign = System.Drawing.ContentAlignment.BottomRight;
            this.lblpedido.Location = new System.Drawing.Point(5, 64);
            this.lblpedido.Name = "lblpedido";
            this.lblpedido.Size = new System.Drawing.Size(333, 49);
            this.lblpedido.TabIndex = 15;
            this.lblpedido.Text = "Opa!!! Um Pedido Acabou de Chegar :)";
            this.lblpedido.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblpedido.Visible = false;
            // 
            // LblInfo
            // 
            this.LblInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.LblInfo.BackColor = System.Drawing.Color.Transparent;
            this.LblInfo.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LblInfo.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.LblInfo.Location = new System.Drawing.Point(3, 58);
            this.LblInfo.Name = "LblInfo";
            this.LblInfo.Size = new System.Drawing.Size(333, 33);
            this.LblInfo.TabIndex = 2;
            this.LblInfo.Text = "DMaster Farmácia Digital";
            this.LblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(41, 2);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(263, 52);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 13;
            this.pictureBox1.TabStop = false;
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.label1.Location = new System.Drawing.Point(-4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(347, 55);
            this.label1.TabIndex = 14;
            // 
            // Bola10
            // 
            this.Bola10.Enabled = false;
            this.Bola10.ForeColor = System.Drawing.Color.Red;
            this.Bola10.Image = ((System.Drawing.Image)(resources.GetObject("Bola10.Image")));
            this.Bola10.Location = new System.Drawing.Point(256, 94);
            this.Bola10.Name = "Bola10";
            this.Bola10.Size = new System.Drawing.Size(21, 20);
            this.Bola10.TabIndex = 12;
            // 
            // Bola9
            // 
            this.Bola9.Enabled = false;
            this.Bola9.ForeColor = System.Drawing.Color.Red;
            this.Bola9.Image = ((System.Drawing.Image)(resources.GetObject("Bola9.Image")));
            this.Bola9.Location = new System.Drawing.Point(235, 94);
            this.Bola9.Name = "Bola9";
            this.Bola9.Size = new System.Drawing.Size(21, 20);
            this.Bola9.TabIndex = 11;
            // 
            // Bola7
            // 
            this.Bola7.Enabled = false;
            this.Bola7.ForeColor = System.Drawing.Color.Red;
            this.Bola7.Image = ((System.Drawing.Image)(resources.GetObject("Bola7.Image")));
            this.Bola7.Location = new System.Drawing.Point(195, 94);
            this.Bola7.Name = "Bola7";
            this.Bola7.Size = new System.Drawing.Size(21, 20);
            this.Bola7.TabIndex = 10;
            // 
            // Bola8
            // 
            this.Bola8.Enabled = false;
            this.Bola8.ForeColor = System.Drawing.Color.Red;
            this.Bola8.Image = ((System.Drawing.Image)(resources.GetObject("Bola8.Image")));
            this.Bola8.Location = new System.Drawing.Point(215, 94);
            this.Bola8.Name = "Bola8";
            this.Bola8.Size = new System.Drawing.Size(21, 20);
            this.Bola8.TabIndex = 9;
            // 
            // Bola2
            // 
            this.Bola2.Enabled = false;
            this.Bola2.ForeColor = System.Drawing.Color.Red;
            this.Bola2.Image = ((System.Drawing.Image)(resources.GetObject("Bola2.Image")));
            this.Bola2.Location = new System.Drawing.Point(97, 94);
            this.Bola2.Name = "Bola2";
            this.Bola2.Size = new System.Drawing.Size(21, 20);
            this.Bola2.TabIndex = 8;
            // 
            // Bola3
            // 
            this.Bola3.Enabled = false;
            this.Bola3.ForeColor = System.Drawing.Color.Red;
            this.Bola3.Image = ((System.Drawing.Image)(resources.GetObject("Bola3.Image")));
            this.Bola3.Location = new System.Drawing.Point(117, 94);
            this.Bola3.Name = "Bola3";
            this.Bola3.Size = new System.Drawing.Size(21, 20);
            this.Bola3.TabIndex = 7;
            // 
            // Bola4
            // 
            this.Bola4.Enabled = false;
            this.Bola4.ForeColor = System.Drawing.Color.Red;
            this.Bola4.Image = ((System.Drawing.Image)(resources.GetObject("Bola4.Image")));
            this.Bola4.Location = new System.Drawing.Point(137, 94);
            this.Bola4.Name = "Bola4";
            this.Bola4.Size = new System.Drawing.Size(21, 20);
            this.Bola4.TabIndex = 6;
            // 
            // Bola5
            // 
            this.Bola5.Enabled = false;
            this.Bola5.ForeColor = System.Drawing.Color.Red;
            this.Bola5.Image = ((System.Drawing.Image)(resources.GetObject("Bola5.Image")));
            this.Bola5.Location = new System.Drawing.Point(156, 94);
            this.Bola5.Name = "Bola5";
            this.Bola5.Size = new System.Drawing.Size(21, 20);
            this.Bola5.TabIndex = 5;
            // 
            // Bola6
            // 
            this.Bola6.Enabled = false;
            this.Bola6.ForeColor = System.Drawing.Color.Red;
            this.Bola6.Image = ((System.Drawing.Image)(resources.GetObject("Bola6.Image")));
            this.Bola6.Location = new System.Drawing.Point(176, 94);
            this.Bola6.Name = "Bola6";
            this.Bola6.Size = new System.Drawing.Size(21, 20);
            this.Bola6.TabIndex = 4;
            // 
            // Bola1
            // 
            this.Bola1.Enabled = false;
            this.Bola1.ForeColor = System.Drawing.Color.Red;
            this.Bola1.Image = ((System.Drawing.Image)(resources.GetObject("Bola1.Image")));
            this.Bola1.Location = new System.Drawing.Point(76, 94);
            this.Bola1.Name = "Bola1";
            this.Bola1.Size = new System.Drawing.Size(21, 20);
            this.Bola1.TabIndex = 3;
            // 
            // NotifyIcon1
            // 
            this.NotifyIcon1.ContextMenuStrip = this.ContextMenuStrip1;
            this.NotifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("NotifyIcon1.Icon")));
            this.NotifyIcon1.Text = "DMaster - Farmácia Digital";
            this.NotifyIcon1.Visible = true;
            // 
            // ContextMenuStrip1
            // 
            this.ContextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.MnuVisualizar,
            this.ToolStripSeparator1,
            this.MnuAtualizar,
            this.toolStripSeparator2,
            this.MnuFechar});
            this.ContextMenuStrip1.Name = "ContextMenuStrip1";
            this.ContextMenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional;
            this.ContextMenuStrip1.Size = new System.Drawing.Size(201, 82);
            
            // 
            // MnuVisualizar
            // 
            this.MnuVisualizar.Name = "MnuVisualizar";
            this.MnuVisualizar.Size = new System.Drawing.Size(200, 22);
            this.MnuVisualizar.Text = "Visualizar";
            this.MnuVisualizar.Click += new System.EventHandler(this.MnuVisualizar_Click);
            // 
            // ToolStripSeparator1
            // 
            this.ToolStripSeparator1.Name = "ToolStripSeparator1";
            this.ToolStripSeparator1.Size = new System.Drawing.Size(197, 6);
            // 
            // MnuAtualizar
            // 
            this.MnuAtualizar.Name = "MnuAtualizar";
            this.MnuAtualizar.Size = new System.Drawing.Size(200, 22);
            this.MnuAtualizar.Text = "Atualizar Configurações";
            this.MnuAtualizar.Click += new System.EventHandler(this.MnuAtualizar_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(197, 6);
            // 
            // MnuFechar
            // 
            this.MnuFechar.Name = "MnuFechar";
            this.MnuFechar.Size = new System.Drawing.Size(200, 22);
            this.MnuFechar.Text = "Fechar";
            this.MnuFechar.Click += new System.EventHandler(this.MnuFechar_Click);
            // 
            // Timer1
            // 
            this.Timer1.Interval = 1000;
            this.Timer1.Tick += new System.EventHandler(this.Timer1_Tick);
            // 
            // frmPrincipal
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(378, 151);
            this.Controls.Add(this.Panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmPrincipal";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "DMaster - Gestor Farmácia Digital ";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPrincipal_FormClosing);
            this.Shown += new System.EventHandler(this.frmPrincipal_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPrincipal_KeyDown);
            this.Panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ContextMenuStrip1.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
