/*
 * Runs a tray-resident form that syncs products and polls orders through OperacoesProds. On Shown
 * it reads a server name from a fixed ini file, checks the database, loads or creates the app
 * configuration, checks required files and seed records, may hand off to a self-updater,
 * authenticates against the API, then hides and starts Timer1. Each tick advances segs from 1 to
 * 10 and lights one Bola label; ticks 5 and 10 poll orders, and tick 10 also runs the product sync
 * and restarts the cycle. Long steps disable Timer1 while they run, and Pause blocks the UI thread
 * between steps.
 */
using AppFarmaDig.BLL;
using AppFarmaDig.DTO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Media;
using System.Windows.Forms;

namespace AppFarmaDig
{
    public partial class frmPrincipal : Form
    {
        /// <summary>
        /// Shown in the window title and compared with the server's version in
        /// VerificaAtualizacoes.
        /// </summary>
        private const string VERSAO = "1.2.6";
        /// <summary>
        /// True while an order alert is on screen; frmPrincipal_FormClosing uses it to turn the
        /// alert off when the window is closed.
        /// </summary>
        private bool pedidoRecebido;
        /// <summary>
        /// Created in frmPrincipal_Shown, so AlertaPedido must not run before the form has been
        /// shown.
        /// </summary>
        private SoundPlayer alerta;
        private string myPath = Application.StartupPath;
        /// <summary>
        /// Starts true and is set by the authentication loop; MnuAtualizar_Click asks for the exit
        /// code only when this is true.
        /// </summary>
        private bool autenticOk = true;
        /// <summary>
        /// Tick counter for the 10-step cycle in Timer1_Tick; it is reset to 0 at step 10, so it
        /// stays within 0..10.
        /// </summary>
        private byte segs = 0;

        public frmPrincipal()
        {
            InitializeComponent();
        }

        /// <summary>
        /// F2 runs a product sync at once, lighting every Bola label while it runs and then
        /// restarting the tick cycle from zero.
        /// </summary>
        private void frmPrincipal_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.F2)
            {
                Bola1.Enabled = true;
                Bola2.Enabled = true;
                Bola3.Enabled = true;
                Bola4.Enabled = true;
                Bola5.Enabled = true;
                Bola6.Enabled = true;
                Bola7.Enabled = true;
                Bola8.Enabled = true;
                Bola9.Enabled = true;
                Bola10.Enabled = true;

                Processamento();

                // Resetting segs makes the next order poll happen five ticks after the manual
                // sync, not at whatever step the cycle had reached.
                segs = 0;
                Bola1.Enabled = false;
                Bola2.Enabled = false;
                Bola3.Enabled = false;
                Bola4.Enabled = false;
                Bola5.Enabled = false;
                Bola6.Enabled = false;
                Bola7.Enabled = false;
                Bola8.Enabled = false;
                Bola9.Enabled = false;
                Bola10.Enabled = false;
            }
        }

        /// <summary>
        /// Sends new products in batches until none remain or a batch fails, then sends every
        /// changed product and saves the time of this sync. Timer1 is off for the whole run so that
        /// ticks cannot start a second sync while this one is inside Pause.
        /// </summary>
        private void Processamento()
        {
            Timer1.Enabled = false;

            LblInfo.Text = "Verificando Novos Produtos...";
            // The label text is painted by the DoEvents inside Pause before the two-second wait.
            Pause(2);

            DateTime dt;
            List<ProdutoPutDTO> listaProds;
            

                    // Each pass sends one batch; the loop goes on only while the API reply
                    // contains "cod_drugstore" and AtualizaInclusoes reports at least one product
                    // stored. Any other result logs to the "inclusao" log, shows the message and
                    // stops.
                    while (true)
                    {
                        // An empty string means there are no new products, which ends the loop at
                        // once.
                        var js = OperacoesProds.RetProdutosNovos();
                        var mensagem = "";

                        if (js != "")
                        {
                            // Operation 2 of ProcessaProd takes the JSON of new products; the
                            // reply text decides the branch below.
                            var ret = OperacoesProds.ProcessaProd(2, js);

                            if (ret != "")
                            {
                                // A reply holding "cod_drugstore" is treated as success and handed
                                // to AtualizaInclusoes, which returns how many products it
                                // recorded.
                                if (ret.IndexOf("cod_drugstore") >= 0)
                                {
                                    var qtdProd = OperacoesProds.AtualizaInclusoes(ret);

                                    // A reply that looked successful but stored nothing stops the
                                    // loop, so the same batch is not sent again and again.
                                    if (qtdProd == 0)
                                    {
                                        mensagem = "Ocorrou Um Erro Nenhum Produto Foi Atualizado";
                                        Funcoes.CriaLog("inclusao", mensagem);
                                        LblInfo.Text = mensagem;
                                        Pause(1);
                                        break;
                                    }
                                    else
                                    {
                                        // "\r" splits the label into two lines: the count, then
                                        // the current time.
                                        mensagem = "Último Envio " + qtdProd + " PRODUTOS NOVOS" +
                                                   "\rEm: " + DateTime.Now.ToString();
                                        Funcoes.CriaLog("inclusao", mensagem);
                                        LblInfo.Text = mensagem;
                                    }
                                }
                                else if (ret.IndexOf("timed out") >= 0)
                                {
                                    mensagem = "Ocorreu Time-out no Cadastramento de Produtos";
                                    Funcoes.CriaLog("inclusao", mensagem);
                                    LblInfo.Text = mensagem;
                                    Pause(1);
                                    break;
                                }
                                else
                                {
                                    mensagem = "Ocorreu Um Erro No Cadastramento de Produtos: " + ret;
                                    Funcoes.CriaLog("inclusao", mensagem);
                                    LblInfo.Text = mensagem;
                                    Pause(1);
                                    break;
                                }
                            }
                            else
                            {
                                mensagem = "Api Cadastrar Produtos Retornou Vazio";
                                Funcoes.CriaLog("inclusao", mensagem);
                                LblInfo.Text = mensagem;
                                Pause(1);
                                break;
                            }
                        }
                        else
                        {
                            break;
                        }
                    }

                    ///**** ALTERAÇÃO PRODUTOS
                    LblInfo.Text = "Verificando Atualizações de Produtos...";
                    Pause(1);

                    // dt comes back through the out parameter and is written to UltAtFdig.cfg
                    // below only after every changed product has been sent.
                    listaProds = OperacoesProds.RetProdutoAlt(out dt);
                    for (int i = 0; i < listaProds.Count; i++)
                    {
                        var prod = listaProds[i];
                        // Progress is shown as one-based, so the first of 3 products reads "1 de
                        // 3".
                        LblInfo.Text = "Atualizando Produto: " + (i + 1) + " de " + listaProds.Count;

                        OperacoesProds.EnvProdutoAlt(prod);
                    }

                    // The file is overwritten with one line, and Param.dtUltAtualiz is given the
                    // same dd/MM/yyyy HH:mm:ss text, so memory and file agree.
                    using (var arq = new StreamWriter(Application.StartupPath + "\\" + "UltAtFdig.cfg"))
                    {
                        Param.dtUltAtualiz = dt.ToString("dd/MM/yyyy HH:mm:ss");
                        arq.WriteLine(dt.ToString("dd/MM/yyyy HH:mm:ss"));
                    }

            LblInfo.Text = "Aguardando o Processamento...";
            Pause(1);

            // Turning Timer1 back on here restarts ticks once the whole sync is done.
            Timer1.Enabled = true;
        }

        /// <summary>
        /// Polls the API for orders, saves each one with Funcoes.GravaPedido and raises the
        /// on-screen and sound alert when a batch arrives.
        /// </summary>
        private void VerificaPedidos()
        {
            Timer1.Enabled = false;

            this.LblInfo.Text = "Verificando Pedidos Aguarde...";
            Pause(1);

            // Operation 4 of ProcessaProd takes no body; its reply is tested as text before it is
            // parsed.
            var js = OperacoesProds.ProcessaProd(4, "");

            // Parsing is tried only when the reply contains both "[{" and "}]", that is, something
            // shaped like a JSON array of objects; "[]" or an error text skips it without an
            // alert.
            if (js.IndexOf("[{") >= 0)
            {
                if (js.IndexOf("}]") >= 0)
                {
                    var Pedido = Funcoes.RetObj<PedidosDTO[]>(js);

                    if (Pedido != null)
                    {
                        // Orders are saved in array order, and saving stops at the first null
                        // entry.
                        for (var i = 0; i < Pedido.Length; i++)
                        {
                            if (Pedido[i] != null)
                            {
                                Funcoes.GravaPedido(Pedido[i]);
                            }
                            else
                            {
                                break;
                            }
                        }

                        // The alert fires whenever the array parsed, even if saving stopped at a
                        // null first entry.
                        AlertaPedido(true);
                    }
                }
            }

            LblInfo.Text = "Aguardando o Processamento...";
            Pause(1);

            // Polling goes on while the alert is shown, so later orders are saved too.
            Timer1.Enabled = true;
        }

        /// <summary>
        /// Turns the order alert on or off. On, it keeps the window on top, shows the banner,
        /// disables the tray menu items, shows the form and plays the sound; off reverses these and
        /// stops the sound.
        /// </summary>
        public void AlertaPedido(bool ativar)
        {
            TopMost = ativar;
            lblpedido.Visible = ativar;
            pedidoRecebido = ativar;
            // The tray items are enabled only while no alert is active, so the alert has to be
            // dismissed by closing the window.
            MnuVisualizar.Enabled = !ativar;
            MnuFechar.Enabled = !ativar;
            MnuAtualizar.Enabled = !ativar;

            if (ativar)
            {
                Show();
                alerta.Play();
            }
            else
            {
                alerta.Stop();
                LblInfo.Text = "Aguardando o Processamento...";
                Pause(1);
            }
        }

        /// <summary>
        /// Each tick adds one to segs and lights the matching Bola label; with the interval set in
        /// frmPrincipal_Shown at 6000 ms, ten ticks make up about one minute plus the pauses inside
        /// the work.
        /// </summary>
        private void Timer1_Tick(object sender, EventArgs e)
        {
            segs++;

            switch (segs)
            {
                case 1:
                    Bola1.Enabled = true;
                    break;

                case 2:
                    Bola2.Enabled = true;
                    break;

                case 3:
                    Bola3.Enabled = true;
                    break;

                case 4:
                    Bola4.Enabled = true;
                    break;

                case 5:
                    Bola5.Enabled = true;
                    // Halfway through the cycle only orders are polled.
                    VerificaPedidos();
                    break;

                case 6:
                    Bola6.Enabled = true;
                    break;

                case 7:
                    Bola7.Enabled = true;
                    break;

                case 8:
                    Bola8.Enabled = true;
                    break;

                case 9:
                    Bola9.Enabled = true;
                    break;

                case 10:
                    Bola10.Enabled = true;
                    // At the end of the cycle orders are polled first, then products are synced.
                    VerificaPedidos();
                    Processamento();

                    // After the reset the next tick is step 1 again, and the labels start dark.
                    segs = 0;
                    Bola1.Enabled = false;
                    Bola2.Enabled = false;
                    Bola3.Enabled = false;
                    Bola4.Enabled = false;
                    Bola5.Enabled = false;
                    Bola6.Enabled = false;
                    Bola7.Enabled = false;
                    Bola8.Enabled = false;
                    Bola9.Enabled = false;
                    Bola10.Enabled = false;
                    break;
            }
        }

        private void MnuVisualizar_Click(object sender, EventArgs e)
        {
            Show();
        }

        /// <summary>
        /// Asks for an exit code through frmCaptura, which returns its text in Tag; the app quits
        /// only if that text equals today's date as ddMMyyyy, eight digits with no separators.
        /// </summary>
        private void MnuFechar_Click(object sender, EventArgs e)
        {
            Timer1.Enabled = false;

            var senha = new frmCaptura();
            senha.ShowDialog();
            // A null Tag, for example when the dialog is closed without input, becomes "" and so
            // never matches.
            var ret = senha.Tag?.ToString() ?? "";

            senha.Close();
            senha.Dispose();
            senha = null;

            var dt = DateTime.Now.ToString("ddMMyyyy");
            if (ret == dt)
            {
                // Close alone is cancelled by frmPrincipal_FormClosing, so the Dispose that
                // follows is what removes the form before Application.Exit.
                Close();
                Dispose();
                Application.Exit();
            }
            else
            {
                MessageBox.Show(this, "Senha Inválida !", "App Farmácia Digital", MessageBoxButtons.OK,
                    MessageBoxIcon.Hand);

                // Timer1 was stopped while the dialog was open and restarts only when the code is
                // rejected.
                Timer1.Enabled = true;
            }
        }

        /// <summary>
        /// Every close request is cancelled and the form is only hidden, so the tray icon and
        /// polling keep running; closing the window is also how an active order alert is dismissed.
        /// </summary>
        private void frmPrincipal_FormClosing(object sender, FormClosingEventArgs e)
        {
            e.Cancel = true;
            Hide();

            if (pedidoRecebido) AlertaPedido(false);
        }

        /// <summary>
        /// Runs the whole startup sequence. Each failed check shows a message or pauses, then
        /// disposes the form and exits; only full success ends with Timer1 running and the form
        /// hidden.
        /// </summary>
        private void frmPrincipal_Shown(object sender, EventArgs e)
        {
            Text = "DMaster - Farmácia Digital " + VERSAO;
            var arqcfg = "C:\\MelnoTix\\Config.ini";


            // The sound file is loaded from the folder that holds the executable.
            alerta = new SoundPlayer(myPath + "\\" + "alerta.wav");

            var intervalo = 0;
            Pause(1);

            if (!File.Exists(arqcfg))
            {
                MessageBox.Show("Pasta do Sistema DMaster Farma Não Localizada", "Configurações",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
                Dispose();
                Application.Exit();
            }
            else
            {
                using (var reader = new StreamReader(arqcfg))
                {
                    var linha = reader.ReadLine();
                    // Only the first line of the ini file is used; it is passed to Funcoes.PosVt
                    // with 0 and '|' to get the server name for the first database connection.
                    Param.servidor = Funcoes.PosVt(linha, 0, '|');
                    
                }
                
                // This connection is used to reach the remote database and, later, to check the
                // seed records.
                var BD = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "<db-password>");
                if (!BD.VerificaBdRemoto(Param.servidor))
                {
                    LblInfo.Text = "Servidor Não Acessível: " + Param.servidor;
                    Pause(5);
                    Close();
                    Dispose();
                    Application.Exit();
                }
                else
                {
                    var cfg = RetConfig();
                    if (cfg == null)
                    {
                        Close();
                        Dispose();
                        Application.Exit();
                    }
                    else
                    {
                        Param.loginCliente = cfg.LoginCliente;
                        Param.senhaCliente = cfg.SenhaCliente;
                        Param.endPoint = cfg.Endpoint;
                        // The configured server replaces the one read from the ini file, so later
                        // connections go to it.
                        Param.servidor = cfg.Servidor;
                        Param.nomeCliente = cfg.NomeCliente;
                        Param.descontoClasse = cfg.DescontoClasse;

                        // The order matters: files are checked, seed records are checked, and only
                        // then does the update check run.
                        if (!VerificaArquivos())
                        {
                            Close();
                            Dispose();
                            Application.Exit();
                        }
                        else if (!VerificaCadastros(BD))
                        {
                            Close();
                            Dispose();
                            Application.Exit();
                        }
                        else
                        {
                            // One minute split into ten ticks: 1 * 1000 * 60 / 10 = 6000 ms, which
                            // replaces the 1000 ms set in the designer.
                            Funcoes.CriaAtalho();
                            intervalo = 1;

                            Timer1.Interval = intervalo * 1000 * 60 / 10;

                            // If an update is launched, VerificaAtualizacoes disposes the form,
                            // and the IsDisposed test stops startup here.
                            VerificaAtualizacoes();
                            if (IsDisposed) return;

                            LblInfo.Text = "Aguardando Autenticação...";
                            // The credentials are sent as JSON with the fields login and pass.
                            var login = new JsonSerialize().ConverteObjectParaJSon(new { login = Param.loginCliente, pass = Param.senhaCliente });

                            while (true)
                            {
                                // Operation 1 of ProcessaProd authenticates; a reply whose error
                                // field is set counts as a failure.
                                var ret = OperacoesProds.ProcessaProd(1, login);
                                if (ret != "")
                                {
                                    var autentic = Funcoes.RetObj<AutenticDTO>(ret);
                                    if (autentic.error != null)
                                    {
                                        LblInfo.Text = "Falha na Autenticação.";
                                        Funcoes.CriaLog("autenticacao", "Falha na Autenticação:\r" + ret);
                                        autenticOk = false;
                                    }
                                    else
                                    {
                                        // The drugstore code and access token are kept in Param
                                        // for later API calls.
                                        Param.cod_drugstore = autentic.cod_drugstore;
                                        Param.tokenAcesso = autentic.access_token;
                                        LblInfo.Text = "Autenticação Concluída Com Sucesso!";
                                        autenticOk = true;
                                    }
                                }
                                else
                                {
                                    LblInfo.Text = "Falha na Autenticação Avisar Suporte Técnico";
                                    Funcoes.CriaLog("autenticacao", "Falha na Autenticação:\rRetornou vazio");
                                    autenticOk = false;
                                }

                                // On failure the user is asked whether to retry; answering No
                                // leaves the loop with autenticOk false.
                                if (!autenticOk)
                                {
                                    if (MessageBox.Show(this, "Autenticação Falhou. Tentar Novamente?",
                                            "DMaster", MessageBoxButtons.YesNo, MessageBoxIcon.Question) ==
                                        DialogResult.No)
                                    {
                                        autenticOk = false;
                                        break;
                                    }
                                }
                                else
                                {
                                    break;
                                }
                            }

                            // When authentication is abandoned the form stays visible and Timer1
                            // stays off, so nothing is polled.
                            if (!autenticOk) return;

                            Timer1.Enabled = true;
                            Hide();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks that the database version is at least 215 and makes sure three seed records
        /// exist: a user named FARMACIA DIGITAL and two Convenios rows, FARMACIA DIGITAL with Tipo
        /// 1 and CARTAO FARMACIA DIGITAL with Tipo 2. Any missing one is inserted, and a failed
        /// insert returns false.
        /// </summary>
        private bool VerificaCadastros(OperacoesBD Banco)
        {
            var versao = 0;
            var sql = "SELECT VersaoBanco FROM Parametros";
            sql = Banco.ExecutaSqlRet(sql);

            // A value that does not parse leaves versao at 0, which fails the version check.
            int.TryParse(sql, out versao);
            if (versao < 215)
            {
                LblInfo.Text = "- O Sistema DMASTER FARMA Deve Ser Atualizado -";
                Pause(7);
                return false;
            }

            sql = "SELECT Codigo FROM Usuarios WHERE Nome = 'FARMACIA DIGITAL'";
            var cod_usuario = Banco.ExecutaSqlRet(sql);

            if (cod_usuario == "")
            {
                // A new code is the current maximum plus one, so a highest code of 41 gives 42.
                sql = "SELECT MAX(Codigo) FROM Usuarios";
                sql = Banco.ExecutaSqlRet(sql);
                cod_usuario = (int.Parse(sql) + 1).ToString();

                sql = "INSERT INTO Usuarios(" +
                      "Codigo, " +
                      "Nome, " +
                      "Endereco, " +
                      "Bairro, " +
                      "Cidade, " +
                      "Cep, " +
                      "Telefone, " +
                      "Celular, " +
                      "Tipo, " +
                      "Senha, " +
                      "Acesso, " +
                      "Inativo, " +
                      "IdAtualiz, " +
                      "Smovel, " +
                      "Adm, " +
                      "Cpf, " +
                      "SenhaFpop" +
                      ") VALUES (" +
                      cod_usuario + "," +
                      "'FARMACIA DIGITAL'," +
                      "''," +
                      "''," +
                      "''," +
                      "'00.000-000'," +
                      "'(00)0000-0000'," +
                      "'(00)00000-0000'," +
                      "0,'±','" +
                      "¢²¤´¦¶¨¸ªº¬¼®¾°À²Â´Ä¶Æ¸ÈºÊ¼Ì¾ÎÀÐÂÒÄÔÆÖÈØÊÚÌÜÎÞÐàÒâÔäÖæØèÚêÜìÞîàðâòäôæöèøêúìüîþð\x05°ò\x05°ô\x05°ö\x05°ø\x05°ú\x05°ü\x05°þ\x05°\x05¡\x05°\x05¡\x05°\x05¡\x05°\x05¡\x05°\x05¡'," +
                      "1,0,'CFCD208495D565EF66E7DFF9F98764DA',0,'000.000.000-00','')";

                // ExecutaSql returning 0 is taken to mean no row was inserted.
                if (Banco.ExecutaSql(sql, '|') == 0)
                {
                    MessageBox.Show(this, "Ocorreu Um Erro ao Cadastrar Vendedor Codigo: " + cod_usuario, "ERRO",
                        MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return false;
                }
            }

            // The lookup matches both the name and Tipo 1, so a row with the same name but another
            // Tipo does not count.
            sql = "SELECT Codigo FROM Convenios WHERE Nome = 'FARMACIA DIGITAL' AND Tipo = 1";
            var Convenio = Banco.ExecutaSqlRet(sql);
            if (Convenio == "")
            {
                sql = "SELECT MAX(Codigo) FROM Convenios";
                sql = Banco.ExecutaSqlRet(sql);
                Convenio = (int.Parse(sql) + 1).ToString();

                sql = "INSERT INTO Convenios(" +
                      "Codigo, " +
                      "Nome, " +
                      "Cnpj, " +
                      "IE, " +
                      "Endereco, " +
                      "Complemento, " +
                      "Numero, " +
                      "Bairro, " +
                      "Cidade, " +
                      "UF, " +
                      "Cep, " +
                      "CodMunicipio, " +
                      "Telefone, " +
                      "Contato, " +
                      "Email, " +
                      "Tipo, " +
                      "TipoConv, " +
                      "Bloqueado, " +
                      "OfertaPrazo, " +
                      "DescEntrega, " +
                      "DescGeral, " +
                      "PercentJuros, " +
                      "Multa, " +
                      "Copias, " +
                      "Tolerancia, " +
                      "Carencia, " +
                      "Vencimento, " +
                      "Maxparcela, " +
                      "Ultima_alt, " +
                      "Ultimo_acesso, " +
                      "Senha, " +
                      "TxFinanc, " +
                      "IdAtualiz, " +
                      "MensCupom, " +
                      "TxOperadora, IdAdquirente, " +
                      "ImpCupom" +
                      ") VALUES (" +
                      Convenio + "," +
                      "'FARMACIA DIGITAL'," +
                      "'00.000.000/0000-00'," +
                      "''," +
                      "'RUA EXEMPLO'," +
                      "''," +
                      "'100'," +
                      "'CENTRO'," +
                      "'CIDADE EXEMPLO'," +
                      "'MG'," +
                      "'00.000-000',0," +
                      "'(00)0000-0000'," +
                      "''," +
                      "''," +
                      "1,3,0,0,0,0,0,0,1,0,0,0,1,'01/01/1900','01/01/1900',0,0,1,'',0,'',0)";

                if (Banco.ExecutaSql(sql, '|') == 0)
                {
                    MessageBox.Show(this,
                        "Ocorreu Um Erro ao Cadastrar Convênio Codigo: " + Convenio, "ERRO",
                        MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return false;
                }
            }

            // The result overwrites sql; an empty string means the card record is missing.
            sql = "SELECT Codigo FROM Convenios WHERE Nome = 'CARTAO FARMACIA DIGITAL' AND Tipo = 2";
            sql = Banco.ExecutaSqlRet(sql);
            if (sql == "")
            {
                sql = "SELECT MAX(Codigo) FROM Convenios";
                sql = Banco.ExecutaSqlRet(sql);
                // The code is worked out again from the maximum, so it stays unique even if the
                // Tipo 1 row was just inserted.
                Convenio = (int.Parse(sql) + 1).ToString();

                sql = "INSERT INTO Convenios(" +
                      "Codigo, " +
                      "Nome, " +
                      "Cnpj, " +
                      "IE, " +
                      "Endereco, " +
                      "Complemento, " +
                      "Numero, " +
                      "Bairro, " +
                      "Cidade, " +
                      "UF, " +
                      "Cep, " +
                      "CodMunicipio, " +
                      "Telefone, " +
                      "Contato, " +
                      "Email, " +
                      "Tipo, " +
                      "TipoConv, " +
                      "Bloqueado, " +
                      "OfertaPrazo, " +
                      "DescEntrega, " +
                      "DescGeral, " +
                      "PercentJuros, " +
                      "Multa, " +
                      "Copias, " +
                      "Tolerancia, " +
                      "Carencia, " +
                      "Vencimento, " +
                      "Maxparcela, " +
                      "Ultima_alt, " +
                      "Ultimo_acesso, " +
                      "Senha, " +
                      "TxFinanc, " +
                      "IdAtualiz, " +
                      "MensCupom, " +
                      "TxOperadora, IdAdquirente, " +
                      "ImpCupom" +
                      ") VALUES (" +
                      Convenio + "," +
                      "'CARTAO FARMACIA DIGITAL'," +
                      "'00.000.000/0000-00'," +
                      "''," +
                      "'RUA EXEMPLO'," +
                      "''," +
                      "'100'," +
                      "'CENTRO'," +
                      "'CIDADE EXEMPLO'," +
                      "'MG'," +
                      "'00.000-000',0," +
                      "'(00)0000-0000'," +
                      "''," +
                      "''," +
                      "2,0,0,0,0,0,0,0,1,0,0,0,1,'01/01/1900','01/01/1900',0,0,1,'',0,'',0)";

                if (Banco.ExecutaSql(sql, '|') == 0)
                {
                    MessageBox.Show(this,
                        "Ocorreu Um Erro ao Cadastrar Convênio Codigo: " + Convenio, "ERRO",
                        MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns the stored configuration for this app, or null. With no stored row it checks
        /// through the API that the client is enabled, opens frmConfig and saves its JSON, and
        /// still returns null, so startup exits and the new configuration is read on the next
        /// launch.
        /// </summary>
        private ConfigDTO RetConfig()
        {
            ConfigDTO ret = null;
            //Acesso ao Banco com a Configuração
            var BD = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "<db-password>");
            var sql = "SELECT Configuracao FROM AppConfiguracao WHERE Aplicativo = 'AppFarmaDig'";
            var cfg = BD.ExecutaSqlRet(sql);

            if (cfg != "")
            {
                ret = Funcoes.RetObj<ConfigDTO>(cfg);
            }
            else
            {
                // Param.loginCliente is filled from the Empresa row before the status request
                // below is sent.
                sql = "SELECT Cnpj FROM Empresa";
                Param.loginCliente = BD.ExecutaSqlRet(sql);

                // Operation 5 of ProcessaProd returns the client status; a reply with no "{" is
                // treated as no status.
                var res = OperacoesProds.ProcessaProd(5, "");
                if (res.IndexOf("{") >= 0)
                {
                    var statusdig = Funcoes.RetObj<AppFdigDTO>(res);
                    // A status of 0 means the client is not enabled, and startup stops after seven
                    // seconds.
                    if (statusdig.statusFarmDig == 0)
                    {
                        LblInfo.Text = "*** CLIENTE NÃO HABILITADO ***";
                        Pause(7);
                        return null;
                    }
                }
                else
                {
                    LblInfo.Text = "- Status do Cliente Não Retornado -";
                    Pause(7);
                    return null;
                }

                var config = new frmConfig();
                config.ShowDialog();

                // Nothing is saved when the dialog leaves jsConfig empty; single quotes are
                // doubled so the JSON fits inside the SQL string literal.
                if (config.jsConfig != "")
                {
                    sql = "INSERT INTO AppConfiguracao (Aplicativo, Configuracao, DataCadastro) " +
                          "VALUES('AppFarmaDig','" + (config.jsConfig ?? "").Replace("'", "''") + "','" + DateTime.Now.ToString("s") + "')";
                    BD.ExecutaSql(sql, '|');
                }

                config.Close();
                config.Dispose();
            }

            return ret;
        }

        /// <summary>
        /// Makes sure the updater and two library DLLs exist next to the executable and loads the
        /// time of the last sync from UltAtFdig.cfg into Param.dtUltAtualiz, creating the file with
        /// the current time if needed.
        /// </summary>
        private bool VerificaArquivos()
        {
            if (!File.Exists(myPath + "\\Atz.exe"))
            {
                MessageBox.Show(this, "Arquivo:\r" + myPath + "\\" + "Atz.exe Não Localizado",
                    "ERRO", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }

            if (!File.Exists(myPath + "\\" + "DevComponents.DotNetBar2.dll"))
            {
                MessageBox.Show(this,
                    "Arquivo:\r " + myPath + "\\DevComponents.DotNetBar2.dll Não Localizado", "ERRO",
                    MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }

            if (!File.Exists(myPath + "\\" + "DotNetZip.dll"))
            {
                MessageBox.Show(this,
                    "Arquivo:\r" + myPath + "\\" + "DotNetZip.dll Não Localizado", "ERRO",
                    MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }

            // On first run the file gets the current time in the current culture's default format;
            // Processamento later rewrites it as dd/MM/yyyy HH:mm:ss.
            if (!File.Exists(myPath + "\\" + "UltAtFdig.cfg"))
            {
                using (var arq = new StreamWriter(myPath + "\\" + "UltAtFdig.cfg"))
                {
                    var dt = DateTime.Now.ToString();
                    arq.WriteLine(dt);
                }
            }

            //**** dtUltAtualiz
            var dtUlt = "";
            if (File.Exists(myPath + "\\" + "UltAtFdig.cfg"))
            {
                using (var arq = new StreamReader(Application.StartupPath + "\\" + "UltAtFdig.cfg"))
                {
                    dtUlt = arq.ReadLine();
                }

                // An empty file gives a null first line, so the file is rewritten with the current
                // time.
                if (dtUlt == null)
                {
                    using (var arq = new StreamWriter(myPath + "\\" + "UltAtFdig.cfg"))
                    {
                        dtUlt = DateTime.Now.ToString();
                        arq.WriteLine(dtUlt);
                    }
                }
            }
            else
            {
                using (var arq = new StreamWriter(myPath + "\\" + "UltAtFdig.cfg"))
                {
                    dtUlt = DateTime.Now.ToString();
                    arq.WriteLine(dtUlt);
                }
            }

            // Trimming removes any whitespace around the value read from the file.
            Param.dtUltAtualiz = dtUlt.Trim();
            return true;
        }

        /// <summary>
        /// Takes seconds and blocks the UI thread for that long, so Pause(2) waits 2000 ms.
        /// DoEvents first lets pending messages run, such as painting a label text that was just
        /// set; the window does not respond during the sleep.
        /// </summary>
        private void Pause(int Intervalo)
        {
            Intervalo = Intervalo * 1000;
            Application.DoEvents();
            System.Threading.Thread.Sleep(Intervalo);
        }

        /// <summary>
        /// Asks for the latest version and, if it is newer, writes the package to AppFarmaDig.zip,
        /// writes Atz.txt for the updater, starts Atz.exe and exits; an error is logged and startup
        /// goes on.
        /// </summary>
        private void VerificaAtualizacoes()
        {
            LblInfo.Text = "Verificando Atualizações...";
            Pause(1);

            var js = Funcoes.VerificaVersao(VERSAO);

            if (js != "")
            {
                var atualizacao = Funcoes.RetObj<AtualizacaoDTO>(js);
                // Versions are compared as integers with the dots removed: "1.2.6" becomes 126,
                // and a server version of "1.3.0" becomes 130, which counts as newer.
                var vNova = int.Parse(atualizacao.Versao.Replace(".", ""));
                var vAtual = int.Parse(VERSAO.Replace(".", ""));

                if (vNova > vAtual)
                {
                    try
                    {
                        Funcoes.DecodeBase64ATZ(atualizacao.Dados, myPath + "\\AppFarmaDig.zip");
                        Pause(1);

                        // Atz.txt is deleted and written again so it holds only the line for this
                        // update.
                        if (File.Exists(myPath + "\\" + "Atz.txt"))
                        {
                            File.Delete(myPath + "\\" + "Atz.txt");
                            Pause(1);
                        }

                        using (var arq = new StreamWriter(myPath + "\\" + "Atz.txt"))
                        {
                            arq.WriteLine("AppFarmaDig!!!!Farmácia Digital Versão " + atualizacao.Versao);
                            Pause(1);
                        }

                        System.Diagnostics.Process.Start(Path.Combine(myPath, "Atz.exe"));
                        Close();
                        Dispose();
                        Application.Exit();
                        return;
                    }
                    catch (Exception ex)
                    {
                        // The error goes both to the CriaLog log and to ErroAtualizacao.log, which
                        // is overwritten each time.
                        Funcoes.CriaLog("Erro Executando Atualização", ex.Message);

                        using (var arq = new StreamWriter(myPath + "\\" + "ErroAtualizacao.log"))
                        {
                            arq.WriteLine(ex.Message);
                        }
                    }
                }
            }

            LblInfo.Text = "Em Processamento...";
            Pause(1);
        }

        /// <summary>
        /// Deletes the stored configuration row and exits, so the next start finds no configuration
        /// and opens frmConfig again. The date code is asked for only when authentication
        /// succeeded.
        /// </summary>
        private void MnuAtualizar_Click(object sender, EventArgs e)
        {
            Timer1.Enabled = false;

            var confAtz = MessageBox.Show("Confirma a Atualização das Configurações?",
                "DMaster - Farmácia Digital", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (confAtz == DialogResult.No)
            {
                Timer1.Enabled = true;
                return;
            }

            var verifica = DateTime.Now.ToString("ddMMyyyy");
            var valida = "";

            if (autenticOk)
            {
                var senha = new frmCaptura();
                senha.ShowDialog();
                valida += senha.Tag?.ToString();

                senha.Close();
                senha.Dispose();
                senha = null;
            }
            else
            {
                // When authentication failed, the expected code is used as the answer, so the
                // reset goes ahead without a prompt.
                valida = verifica;
            }

            if (valida == verifica)
            {
                var BD = new OperacoesBD(Param.servidor, "MCDados", "Mcia", "<db-password>");
                // Removing the row is what makes RetConfig take its first-run path on the next
                // launch.
                var sql = "DELETE AppConfiguracao WHERE Aplicativo = 'AppFarmaDig'";
                BD.ExecutaSql(sql, '|');

                MessageBox.Show(this, "O Aplicativo Deverá Ser Reiniciado",
                    "App Farmácia Digital", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                Close();
                Dispose();
                Application.Exit();
            }
            else
            {
                MessageBox.Show(this, "Senha Inválida!", "App Farmácia Digital",
                    MessageBoxButtons.OK, MessageBoxIcon.Hand);
                Timer1.Enabled = true;
            }
        }
    }
}
