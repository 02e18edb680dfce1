/*
 * Drives the main window through start-up and its later work: authentication, order polling, the
 * timer's progress indicators and the password-protected menu items. Abre saves settings, shows
 * the form and pumps the message loop until start-up ends, then stops the timer so each test fires
 * ticks itself. Param holds state shared across the program (store code, login, token, endpoint),
 * which the tests read after start-up and overwrite before direct calls. Contexto catches
 * exceptions from posted callbacks, so a failure in a continuation is recorded instead of lost.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using AppFarmaDig.BLL;
using AppFarmaDig.DTO;
using Xunit;

namespace AppFarmaDig.Tests
{
    public class PrincipalTests
    {
        /// <summary>Runs what is posted on the thread pool, as Isolado's tests do, and keeps an exception that would reach the UI thread's loop.</summary>
        private sealed class Contexto : SynchronizationContext
        {
            /// <summary>
            /// The last exception thrown by a posted callback; null means none escaped.
            /// </summary>
            public Exception Escapou;

            /// <summary>
            /// The base Post queues the callback on the thread pool, where an unhandled exception
            /// would end the process; the wrapper stores it in Escapou instead.
            /// </summary>
            public override void Post(SendOrPostCallback d, object state) =>
                base.Post(s => { try { d(s); } catch (Exception ex) { Escapou = ex; } }, state);
        }

        /// <summary>Starts the program's window as Program.Main does, with the settings saved, and waits for its start-up.</summary>
        private static frmPrincipal Abre(Ambiente amb, string senha = "farma123")
        {
            // A config file, a cleared AppConfiguracao and one freshly saved row with the given
            // password give every call the same start, so a row from a previous Abre never
            // remains.
            amb.EscreveConfigIni(Ambiente.Sql);
            amb.Banco().ExecutaSql("DELETE AppConfiguracao", '|');
            amb.GravaConfiguracao(senha);
            var form = new frmPrincipal();
            form.Show();
            // Pumps messages in 50 ms steps, up to 600 of them (about 30 s), and stops early once
            // the form hides or is disposed.
            for (int i = 0; i < 600 && form.Visible && !form.IsDisposed; i++) { Application.DoEvents(); Thread.Sleep(50); }
            // Switched off so the periodic work does not run between the test's own calls.
            form.Timer1.Enabled = false;
            return form;
        }

        [Fact]
        public void Inicio_AutenticaComASenhaCertaEComAErradaAvisaEPerguntaSeTentaDeNovo()
        {
            Ambiente.Isolado(() =>
            {
                // Resposta answers No to every yes/no prompt, so the failed-login question below
                // ends the attempt instead of retrying it.
                using (var amb = new Ambiente())
                using (var dlg = new Dialogos { Resposta = texto => DialogResult.No })
                {
                    var form = Abre(amb);
                    Assert.Equal("Autenticação Concluída Com Sucesso!", form.LblInfo.Text);
                    Assert.Equal(new[] { "501", "11222333000181", "FARMACIA EXEMPLO", Ambiente.Api }, new[] { Param.cod_drugstore, Param.loginCliente, Param.nomeCliente, Param.endPoint });
                    // Only the length, 32 characters, is checked, because the token's value is not
                    // known in advance.
                    Assert.Equal(32, Param.tokenAcesso.Length);
                    Assert.Empty(dlg.Mensagens);

                    // A second Abre with a wrong password replaces the saved row; the single
                    // prompt, the logged refusal and the stopped timer make up the expected
                    // failure path.
                    form = Abre(amb, "errada");
                    Assert.Equal("Falha na Autenticação.", form.LblInfo.Text);
                    Assert.Equal(new[] { "Autenticação Falhou. Tentar Novamente?" }, dlg.Mensagens);
                    // Single requires exactly one autenticacao_ log file in the folder, so an
                    // extra file from a second attempt would fail here.
                    Assert.Contains("invalid login", File.ReadAllText(Directory.GetFiles(Path.Combine(Ambiente.Pasta, "LogFDig"), "autenticacao_*").Single()));
                    Assert.False(form.Timer1.Enabled);

                    // A server that answers only after the wait of about 60 s, then no server at all.
                    var lento = new HttpListener();
                    // Port 18087 is served by this listener; 18088, used next, has nothing behind
                    // it, for the refused-connection case.
                    lento.Prefixes.Add("http://127.0.0.1:18087/");
                    lento.Start();
                    // The thread accepts one request and holds its reply for 65 s, so ProcessaProd
                    // must give up and return before any reply arrives.
                    new Thread(() =>
                    {
                        var ctx = lento.GetContext();
                        Thread.Sleep(65000);
                        var corpo = Encoding.UTF8.GetBytes("{\"error\":\"late reply\"}");
                        ctx.Response.OutputStream.Write(corpo, 0, corpo.Length);
                        ctx.Response.Close();
                    }) { IsBackground = true }.Start();
                    var login = "{\"login\":\"11222333000181\",\"pass\":\"farma123\"}";
                    Param.endPoint = "http://127.0.0.1:18087";
                    // An empty string is the expected result both for the timed-out call and for
                    // the refused connection.
                    Assert.Equal("", OperacoesProds.ProcessaProd(1, login));
                    var contexto = new Contexto();
                    // Contexto is installed only for the second call, so anything its
                    // continuations post lands in Escapou, and a null there afterwards means no
                    // exception escaped.
                    SynchronizationContext.SetSynchronizationContext(contexto);
                    Param.endPoint = "http://127.0.0.1:18088";
                    Assert.Equal("", OperacoesProds.ProcessaProd(1, login));
                    // Cleared again so later code on this thread no longer posts through Contexto.
                    SynchronizationContext.SetSynchronizationContext(null);
                    Assert.Null(contexto.Escapou);
                    // The sleeping thread is a background thread, so it does not keep the test
                    // process alive after the listener closes.
                    lento.Close();
                }
            });
        }

        [Fact]
        public void VerificaPedidos_GravaCadaPedidoUmaVezEAlertaAteAJanelaFechar()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                using (new Dialogos())
                {
                    var form = Abre(amb);
                    // A machine whose dates read dd.MM.yyyy: the order's date still goes in right.
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
                    // Called twice under two cultures: the single row asserted below shows that
                    // the second call does not insert the same order again, and that the Data
                    // column holds the order's time whichever culture was current when it was
                    // written.
                    Ambiente.Chama(form, "VerificaPedidos");
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
                    Ambiente.Chama(form, "VerificaPedidos");
                    // Pipe-joined columns: row count, order number, status, integration name and
                    // date.
                    Assert.Equal("1|1001|Pendente|FDIGITAL|16/12/2026 10:30:00", amb.Banco().RetornaReader("SELECT COUNT(*), NumPed, Situacao, Integracao, Data FROM PedOnLine"));
                    var pedido = Funcoes.RetObj<PedidosDTO>(amb.Banco().ExecutaSqlRet("SELECT Json FROM PedOnLine"));
                    Assert.Equal(new[] { "MARIA EXEMPLO", "7891000100103" }, new[] { pedido.cliente.nome, pedido.itens[0].ean_code });
                    // A new order is expected to bring the window forward: label shown, TopMost
                    // on, and the close menu item disabled.
                    Assert.True(form.lblpedido.Visible && form.TopMost && form.Visible && !form.MnuFechar.Enabled);

                    // Per the asserts, closing hides the window and clears the alert state instead
                    // of disposing it, so the form keeps running.
                    form.Close();
                    Assert.False(form.IsDisposed);
                    Assert.False(form.lblpedido.Visible || form.TopMost || form.Visible || !form.MnuFechar.Enabled);
                }
            });
        }

        [Fact]
        public void Timer_UmaBolaPorTickPedidosEm5E10ProdutosEm10ETeclaF2()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                using (new Dialogos())
                {
                    var form = Abre(amb);
                    var bd = amb.Banco();
                    // estado joins the order count and the count of products that have a CodFDig,
                    // as orders|products.
                    Func<string> estado = () => bd.ExecutaSqlRet("SELECT COUNT(*) FROM PedOnLine") + "|" + bd.ExecutaSqlRet("SELECT COUNT(*) FROM Produto WHERE LEN(CodFDig) > 0");
                    var bolas = new[] { form.Bola1, form.Bola2, form.Bola3, form.Bola4, form.Bola5, form.Bola6, form.Bola7, form.Bola8, form.Bola9, form.Bola10 };
                    // Ticks 1 to 4 only light one ball each; nothing is fetched yet.
                    for (int tick = 1; tick <= 4; tick++) Ambiente.Chama(form, "Timer1_Tick", form, EventArgs.Empty);
                    Assert.Equal("0|0", estado());
                    Assert.Equal(4, bolas.Count(b => b.Enabled));
                    // Tick 5 polls orders, and one row appears.
                    Ambiente.Chama(form, "Timer1_Tick", form, EventArgs.Empty);
                    Assert.Equal("1|0", estado());
                    // The order row is deleted so that the poll on tick 10 can be seen adding it
                    // again.
                    bd.ExecutaSql("DELETE PedOnLine", '|');
                    for (int tick = 6; tick <= 9; tick++) Ambiente.Chama(form, "Timer1_Tick", form, EventArgs.Empty);
                    Assert.Equal("0|0", estado());
                    Assert.Equal(9, bolas.Count(b => b.Enabled));
                    // Tick 10 polls orders and sends products: three products get a CodFDig, and
                    // all ten balls go dark, ready for the next cycle.
                    Ambiente.Chama(form, "Timer1_Tick", form, EventArgs.Empty);
                    Assert.Equal("1|3", estado());
                    Assert.Equal(0, bolas.Count(b => b.Enabled));

                    // Clearing every CodFDig and then pressing F2 brings the count back to three,
                    // so F2 is expected to resend the products itself and leave the timer running.
                    bd.ExecutaSql("UPDATE Produto SET CodFDig = ''", '|');
                    Ambiente.Chama(form, "frmPrincipal_KeyDown", form, new KeyEventArgs(Keys.F2));
                    Assert.Equal("1|3", estado());
                    Assert.True(form.Timer1.Enabled);
                }
            });
        }

        [Fact]
        public void Menu_FecharEAtualizarSoComASenhaDoDiaEAtualizarApagaAConfiguracao()
        {
            Ambiente.Isolado(() =>
            {
                // Senha is the password Dialogos gives to password prompts, and Resposta answers
                // Yes to every confirmation.
                using (var amb = new Ambiente())
                using (var dlg = new Dialogos { Senha = "errada", Resposta = texto => DialogResult.Yes })
                {
                    // A saved configuration only: the form is built but never shown or started.
                    amb.GravaConfiguracao("farma123");
                    var form = new frmPrincipal();
                    // With the wrong password, Fechar shows one refusal and Atualizar asks for
                    // confirmation and then refuses; the configuration row stays and the timer
                    // keeps running.
                    Ambiente.Chama(form, "MnuFechar_Click", form, EventArgs.Empty);
                    Ambiente.Chama(form, "MnuAtualizar_Click", form, EventArgs.Empty);
                    Assert.Equal(new[] { "Senha Inválida !", "Confirma a Atualização das Configurações?", "Senha Inválida!" }, dlg.Mensagens);
                    Assert.Equal("1", amb.Banco().ExecutaSqlRet("SELECT COUNT(*) FROM AppConfiguracao"));
                    Assert.True(form.Timer1.Enabled);

                    // The accepted password is the current date formatted as ddMMyyyy.
                    dlg.Senha = DateTime.Now.ToString("ddMMyyyy");
                    Ambiente.Chama(form, "MnuAtualizar_Click", form, EventArgs.Empty);
                    // DoEvents lets anything the handler queued on the message loop run before the
                    // last message is read.
                    Application.DoEvents();
                    Assert.Equal("O Aplicativo Deverá Ser Reiniciado", dlg.Mensagens.Last());
                    Assert.Equal("0", amb.Banco().ExecutaSqlRet("SELECT COUNT(*) FROM AppConfiguracao"));

                    // The count stays at five (the three earlier messages, plus the confirmation
                    // and the restart notice), so Fechar with the right password adds no message
                    // and only stops the timer.
                    form = new frmPrincipal();
                    form.Timer1.Enabled = true;
                    Ambiente.Chama(form, "MnuFechar_Click", form, EventArgs.Empty);
                    Assert.Equal(5, dlg.Mensagens.Count);
                    Assert.False(form.Timer1.Enabled);
                }
            });
        }
    }
}
