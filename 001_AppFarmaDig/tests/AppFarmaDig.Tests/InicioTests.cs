/*
 * Exercises the program's start-up path: shortcut creation, the checks run when the main window is
 * first shown, the database version and seed-record check, and the first-run configuration lookup.
 * Each window test runs its body through Ambiente.Isolado with an Ambiente, and, where prompts
 * matter, a Dialogos, both disposed at the end. Ambiente.Chama is given a target, a member name
 * and its arguments, and its result is cast where the test needs it. Assertions read back form
 * text, recorded dialog messages and rows through the Ambiente's database handles, so each step
 * depends on the state the previous step left.
 */
using System;
using System.IO;
using System.Windows.Forms;
using AppFarmaDig.BLL;
using AppFarmaDig.DTO;
using Xunit;

namespace AppFarmaDig.Tests
{
    public class InicioTests
    {
        [Fact]
        public void CriaAtalho_DeixaOAtalhoNasDuasPastasEUmaSegundaChamadaOMantem()
        {
            // The paths are built the same way as the folders the WshShell stub maps Desktop and
            // Startup to, so the test reads the very files the shortcut saves produce.
            string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            string desktop = Path.Combine(home, "Desktop", "AppFarmacia Digital.lnk");
            string startup = Path.Combine(home, ".config", "autostart", "AppFarmacia Digital.lnk");
            // Both files are removed first, so the asserts see shortcuts written by this run and
            // not ones left by an earlier run.
            File.Delete(desktop);
            File.Delete(startup);

            // The second call runs over shortcuts that already exist and must still leave both
            // files with the same content.
            Funcoes.CriaAtalho();
            Funcoes.CriaAtalho();

            // With the stub, a shortcut's text holds its TargetPath line, so this checks that the
            // target names the program's executable.
            Assert.Contains("AppFarmadig.exe", File.ReadAllText(desktop));
            Assert.Equal(File.ReadAllText(desktop), File.ReadAllText(startup));

            // Only the desktop copy is removed: the next call must recreate the missing file even
            // though the startup one still exists.
            File.Delete(desktop);
            Funcoes.CriaAtalho();
            Assert.Equal(File.ReadAllText(desktop), File.ReadAllText(startup));
        }

        [Fact]
        public void Inicio_SemConfigIniAvisaESemServidorEncerra()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                using (var dlg = new Dialogos())
                {
                    // With no config file written yet, the Shown handler is expected to set the
                    // title, report the missing system folder in exactly one message and dispose
                    // the form.
                    var form = new frmPrincipal();
                    Ambiente.Chama(form, "frmPrincipal_Shown", form, EventArgs.Empty);
                    Assert.Equal("DMaster - Farmácia Digital 1.2.6", form.Text);
                    Assert.Equal(new[] { "Pasta do Sistema DMaster Farma Não Localizada" }, dlg.Mensagens);
                    Assert.True(form.IsDisposed);

                    // The config now points at an address the test expects to be unreachable, so
                    // the second pass gets past the missing-file check and fails at the server
                    // check, with the label echoing the address exactly as written.
                    amb.EscreveConfigIni("127.0.0.1,1667");
                    form = new frmPrincipal();
                    Ambiente.Chama(form, "frmPrincipal_Shown", form, EventArgs.Empty);
                    Assert.Equal("Servidor Não Acessível: 127.0.0.1,1667", form.LblInfo.Text);
                    Assert.True(form.IsDisposed);
                }
            });
        }

        [Fact]
        public void VerificaCadastros_RecusaBancoAntigoECriaUsuarioEConveniosUmaVez()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                {
                    var bd = amb.Banco();
                    var form = new frmPrincipal();
                    // Version 214 is expected to be refused and 215 accepted, so the cut-off lies
                    // between them; the refusal must come before any user row is created, which
                    // the empty lookup below checks.
                    bd.ExecutaSql("UPDATE Parametros SET VersaoBanco = 214", '|');
                    Assert.False((bool)Ambiente.Chama(form, "VerificaCadastros", bd));
                    Assert.Equal("- O Sistema DMASTER FARMA Deve Ser Atualizado -", form.LblInfo.Text);
                    Assert.Equal("", bd.ExecutaSqlRet("SELECT Codigo FROM Usuarios WHERE Nome = 'FARMACIA DIGITAL'"));

                    bd.ExecutaSql("UPDATE Parametros SET VersaoBanco = 215", '|');
                    // Called twice in a row: the counts asserted below (two users, highest code 2,
                    // three Convenios rows) show that the second call adds no duplicate rows.
                    Assert.True((bool)Ambiente.Chama(form, "VerificaCadastros", bd));
                    Assert.True((bool)Ambiente.Chama(form, "VerificaCadastros", bd));
                    Assert.Equal("2", bd.ExecutaSqlRet("SELECT Codigo FROM Usuarios WHERE Nome = 'FARMACIA DIGITAL'"));
                    Assert.Equal("2|FARMACIA DIGITAL|1|3", bd.RetornaReader("SELECT Codigo, Nome, Tipo, TipoConv FROM Convenios WHERE Codigo = 2"));
                    Assert.Equal("3|CARTAO FARMACIA DIGITAL|2|0", bd.RetornaReader("SELECT Codigo, Nome, Tipo, TipoConv FROM Convenios WHERE Codigo = 3"));
                    // Packs three numbers into one string for a single assert: user count, highest
                    // user code, then Convenios count.
                    Assert.Equal("2|2|3", bd.RetornaReader("SELECT COUNT(*), MAX(Codigo) FROM Usuarios") + "|" + bd.ExecutaSqlRet("SELECT COUNT(*) FROM Convenios"));
                }
            });
        }

        [Fact]
        public void PrimeiraExecucao_ClienteDesabilitadoParaEHabilitadoGravaAConfiguracao()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                using (var dlg = new Dialogos())
                {
                    // Banco with a name gives a handle to a second database whose Clientes.AppFDig
                    // flag, per the asserts, decides whether the client is enabled.
                    var central = amb.Banco("Rallalin");
                    central.ExecutaSql("UPDATE Clientes SET AppFDig = 0", '|');
                    var form = new frmPrincipal();
                    // For a disabled client RetConfig returns null, yet Param.loginCliente is
                    // filled and no row reaches AppConfiguracao.
                    Assert.Null(Ambiente.Chama(form, "RetConfig"));
                    Assert.Equal("11222333000181", Param.loginCliente);
                    Assert.Equal("*** CLIENTE NÃO HABILITADO ***", form.LblInfo.Text);
                    Assert.Equal("0", amb.Banco().ExecutaSqlRet("SELECT COUNT(*) FROM AppConfiguracao"));

                    central.ExecutaSql("UPDATE Clientes SET AppFDig = 1", '|');
                    // Config is the value Dialogos hands back for the configuration prompt, here
                    // with every field set.
                    dlg.Config = new ConfigDTO { LoginCliente = "11222333000181", SenhaCliente = "farma123", NomeCliente = "FARMACIA EXEMPLO", Endpoint = Ambiente.Api, Servidor = Ambiente.Sql, DescontoClasse = true };
                    // The same form still returns null even after the client is enabled; only a
                    // fresh form reads back the saved settings, with every field matching what was
                    // supplied.
                    Assert.Null(Ambiente.Chama(form, "RetConfig"));

                    var cfg = (ConfigDTO)Ambiente.Chama(new frmPrincipal(), "RetConfig");
                    Assert.Equal(new object[] { "11222333000181", "farma123", "FARMACIA EXEMPLO", Ambiente.Api, Ambiente.Sql, true },
                        new object[] { cfg.LoginCliente, cfg.SenhaCliente, cfg.NomeCliente, cfg.Endpoint, cfg.Servidor, cfg.DescontoClasse });
                }
            });
        }
    }
}
