/*
 * Test scaffolding for a single test. Ambiente starts the two local Python servers (SQL on port
 * 1666, the HTTP API on PortaApi), waits for their ports, copies into the program folder the files
 * it needs, and points the static Param fields at those servers. Dispose undoes all of this in
 * reverse. Isolado runs each test body on its own STA thread. Dialogos uses a WinForms timer on
 * that thread to answer the program's modal dialogs. Chama, Campo and DefineCampo reach private
 * members through reflection. Tests are serialized because they share ports, Pasta, the working
 * folder and Param.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using AppFarmaDig.BLL;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AppFarmaDig.Tests
{
    /// <summary>
    /// Both stand-ins on fresh data, the program folder (Application.StartupPath) holding what
    /// VerificaArquivos asks for, and a working folder where "C:\MelnoTix\Config.ini" is read.
    /// </summary>
    public sealed class Ambiente : IDisposable
    {
        /// <summary>
        /// Host and port separated by a comma, as SQL Server connection strings expect; 1666 is the
        /// port given to Inicia and EsperaPorta.
        /// </summary>
        public const string Sql = "127.0.0.1,1666";
        public const int PortaApi = 18085;
        public static readonly string Api = "http://127.0.0.1:" + PortaApi;
        public static readonly string Raiz = AchaRaiz();
        public static readonly string Pasta = Application.StartupPath;
        /// <summary>
        /// One folder per instance, named from a GUID in "N" format (32 hex digits, no dashes), so
        /// instances never share files.
        /// </summary>
        public readonly string Temp = Path.Combine(Path.GetTempPath(), "fdig-" + Guid.NewGuid().ToString("N"));
        public readonly string Produtos;
        private readonly List<Process> servidores = new List<Process>();
        /// <summary>
        /// Only files this instance copied itself, so Dispose never deletes files that were already
        /// in Pasta.
        /// </summary>
        private readonly List<string> copiados = new List<string>();
        /// <summary>
        /// Field initializers run before the constructor body, so this captures the folder from
        /// before SetCurrentDirectory, and Dispose can restore it.
        /// </summary>
        private readonly string cwd = Environment.CurrentDirectory;

        public Ambiente()
        {
            Directory.CreateDirectory(Temp);
            // Relative paths used later, such as config.tmp, saida.txt and the Config.ini name,
            // resolve inside Temp.
            Directory.SetCurrentDirectory(Temp);
            // Drops pooled connections, so none left over from an earlier server process are
            // reused.
            SqlConnection.ClearAllPools();
            Produtos = Path.Combine(Temp, "produtos.json");
            // The SQL server receives its port, a data folder, and name=file pairs, each
            // database's schema script listed before its demo data script.
            Inicia(Path.Combine(Raiz, "stubs", "sqlserver", "server.py"), "1666", Path.Combine(Temp, "db"),
                "MCDados=" + Path.Combine(Raiz, "001_AppFarmaDig", "db", "MCDados.sql"),
                "MCDados=" + Path.Combine(Raiz, "stubs", "sqlserver", "demo_MCDados.sql"),
                "Rallalin=" + Path.Combine(Raiz, "001_AppFarmaDig", "db", "Rallalin.sql"),
                "Rallalin=" + Path.Combine(Raiz, "stubs", "sqlserver", "demo_Rallalin.sql"));
            Inicia(Path.Combine(Raiz, "stubs", "farmadigital-api", "server.py"), PortaApi.ToString(),
                Path.Combine(Raiz, "stubs", "farmadigital-api", "demo.json"), Produtos);
            // Both servers must accept connections before anything uses them; each wait is about
            // 10 s at most.
            EsperaPorta(1666);
            EsperaPorta(PortaApi);
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // Files are copied from the test output folder into the program folder only when they
            // are missing there.
            foreach (var arq in new[] { "Atz.exe", "DevComponents.DotNetBar2.dll", "DotNetZip.dll", "alerta.wav" })
            {
                if (File.Exists(Path.Combine(Pasta, arq))) continue;
                File.Copy(Path.Combine(bin, arq), Path.Combine(Pasta, arq));
                copiados.Add(Path.Combine(Pasta, arq));
            }
            // Param is static, so every instance resets these values and one test cannot leak
            // settings into the next.
            Param.servidor = Sql;
            Param.endPoint = Api;
            Param.descontoClasse = false;
            Param.dtUltAtualiz = "01/12/2026 10:00:00";
        }

        /// <summary>
        /// Runs a test body on a thread of its own, as the program runs on its UI thread: its
        /// message queue, timers and the quit message of Application.Exit stay with it. Replies of
        /// the Http* methods arrive on the thread pool: Mono's WinForms context would send them to
        /// the thread that made the first form. A body still running after five minutes fails.
        /// </summary>
        public static void Isolado(Action corpo)
        {
            WindowsFormsSynchronizationContext.AutoInstall = false;
            Exception erro = null;
            var t = new Thread(() => { try { corpo(); } catch (Exception ex) { erro = ex; } });
            // WinForms needs an STA thread. As a background thread, a body that hangs does not
            // keep the test process alive.
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            Assert.True(t.Join(TimeSpan.FromMinutes(5)), "the test body did not end");
            // Rethrowing through ExceptionDispatchInfo keeps the body's own stack trace.
            if (erro != null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(erro).Throw();
        }

        /// <summary>
        /// The database defaults to MCDados; Rallalin is the other one the server loads.
        /// </summary>
        public OperacoesBD Banco(string banco = "MCDados") => new OperacoesBD(Sql, banco, "teste", "teste");

        /// <summary>Under Mono, File.Exists sees "C:\MelnoTix\Config.ini" as one file of that name in the working folder, and StreamReader as C:/MelnoTix/Config.ini.</summary>
        public void EscreveConfigIni(string servidor)
        {
            Directory.CreateDirectory(Path.Combine(Temp, "C:", "MelnoTix"));
            // The server line is written with CRLF, as a line of the file.
            File.WriteAllText(Path.Combine(Temp, "config.tmp"), servidor + "\r\n");
            File.Copy(Path.Combine(Temp, "config.tmp"), Path.Combine(Temp, "C:", "MelnoTix", "Config.ini"), true);
            // With no shell involved, the quoted name reaches cp as one argument that keeps its
            // backslashes, which a Linux file name may contain.
            Process.Start(new ProcessStartInfo("cp", "config.tmp \"C:\\MelnoTix\\Config.ini\"") { UseShellExecute = false }).WaitForExit();
        }

        public void GravaConfiguracao(string senha)
        {
            // JSON built by hand with the property names of ConfigDTO, pointing Endpoint and
            // Servidor at the local servers. senha must contain no double quote, backslash, single
            // quote or "|", or the JSON or the SQL statement breaks.
            string js = "{\"LoginCliente\":\"11222333000181\",\"SenhaCliente\":\"" + senha + "\",\"NomeCliente\":\"FARMACIA EXEMPLO\",\"Endpoint\":\"" + Api + "\",\"Servidor\":\"" + Sql + "\",\"DescontoClasse\":false}";
            Banco().ExecutaSql("INSERT INTO AppConfiguracao (Aplicativo, Configuracao, DataCadastro) VALUES ('AppFarmaDig','" + js + "','16/12/2026 10:00:00')", '|');
        }

        public static object Chama(object alvo, string metodo, params object[] args)
        {
            // Pass a Type to reach a static method: the call then has a null target. The lookup is
            // by name only.
            var tipo = alvo as Type ?? alvo.GetType();
            var m = tipo.GetMethod(metodo, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static);
            try { return m.Invoke(alvo is Type ? null : alvo, args); }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }

        public static T Campo<T>(object alvo, string nome) =>
            (T)alvo.GetType().GetField(nome, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(alvo);

        public static void DefineCampo(object alvo, string nome, object valor) =>
            alvo.GetType().GetField(nome, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(alvo, valor);

        private void Inicia(string script, string porta, params string[] args)
        {
            // Refuses to start if something already answers on the port, so an older server is
            // never mistaken for this one.
            if (PortaAberta(int.Parse(porta))) throw new Exception("port " + porta + " is already in use");
            // The port becomes the first argument, and every argument is quoted.
            args = new[] { porta }.Concat(args).ToArray();
            var psi = new ProcessStartInfo("python3", "\"" + script + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            servidores.Add(Process.Start(psi));
        }

        /// <summary>Waits for a process started from programa in pasta (its command line names both) and kills it.</summary>
        public static bool EncerraProcesso(string pasta, string programa)
        {
            // 300 rounds 100 ms apart, about 30 s. Each round scans /proc for a command line
            // naming pasta/programa.
            for (int i = 0; i < 300; i++)
            {
                foreach (var dir in Directory.GetDirectories("/proc"))
                {
                    string linha;
                    // NUL separators become spaces and backslashes become slashes, so pasta must
                    // use forward slashes. A process that ends between listing and reading is
                    // skipped.
                    try { linha = File.ReadAllText(Path.Combine(dir, "cmdline")).Replace('\0', ' ').Replace('\\', '/'); }
                    catch (Exception) { continue; }
                    // Only numeric /proc entries are processes. The first match is killed and the
                    // search stops.
                    if (linha.Contains(pasta + "/" + programa) && int.TryParse(Path.GetFileName(dir), out int pid))
                    {
                        Process.GetProcessById(pid).Kill();
                        return true;
                    }
                }
                Thread.Sleep(100);
            }
            return false;
        }

        private static bool PortaAberta(int porta)
        {
            // The TcpClient constructor connects, so a successful construction means the port is
            // open.
            try { using (new TcpClient("127.0.0.1", porta)) return true; }
            catch (SocketException) { return false; }
        }

        private static void EsperaPorta(int porta)
        {
            // Up to 100 tries 100 ms apart, about 10 s, then one last check that decides.
            for (int i = 0; i < 100 && !PortaAberta(porta); i++) Thread.Sleep(100);
            if (!PortaAberta(porta)) throw new Exception("stand-in did not start on port " + porta);
        }

        private static string AchaRaiz()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "FarmaDig.slnx"))) dir = dir.Parent;
            return dir.FullName;
        }

        public void Dispose()
        {
            // Forms go first, then the servers are killed, the pools are cleared and the files are
            // removed. The working folder is restored before Temp is deleted, so the process no
            // longer works inside it.
            foreach (var form in Application.OpenForms.Cast<Form>().ToList()) form.Dispose();
            foreach (var p in servidores) { try { p.Kill(); p.WaitForExit(); } catch { } }
            SqlConnection.ClearAllPools();
            // Besides its own copies, this removes the update files and the LogFDig folder that
            // tests leave in Pasta.
            foreach (var arq in copiados.Concat(new[] { "UltAtFdig.cfg", "Atz.txt", "AppFarmaDig.zip" }.Select(a => Path.Combine(Pasta, a))))
                if (File.Exists(arq)) File.Delete(arq);
            if (Directory.Exists(Path.Combine(Pasta, "LogFDig"))) Directory.Delete(Path.Combine(Pasta, "LogFDig"), true);
            Directory.SetCurrentDirectory(cwd);
            Directory.Delete(Temp, true);
        }
    }

    /// <summary>
    /// Answers the program's dialogs as a user would: message boxes (their text is kept), the
    /// password prompt and the settings dialog.
    /// </summary>
    public sealed class Dialogos : IDisposable
    {
        public readonly List<string> Mensagens = new List<string>();
        /// <summary>
        /// Decides each message box's result from its text; by default every box gets OK.
        /// </summary>
        public Func<string, DialogResult> Resposta = texto => DialogResult.OK;
        public string Senha = "";
        /// <summary>
        /// When null, the settings dialog is closed without OK, which leaves its jsConfig "".
        /// </summary>
        public DTO.ConfigDTO Config;
        /// <summary>
        /// A WinForms timer ticks on the thread that pumps its messages, including the loop inside
        /// a modal dialog, so the dialogs can be answered while the code under test waits on them.
        /// </summary>
        private readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };

        public Dialogos()
        {
            timer.Tick += Responde;
            timer.Start();
        }

        private void Responde(object sender, EventArgs e)
        {
            foreach (var form in Application.OpenForms.Cast<Form>().ToList())
            {
                // Any form with a private msgbox_text field is treated as a message box. Setting
                // DialogResult on a modal form closes it.
                var texto = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                if (texto != null)
                {
                    Mensagens.Add((string)texto.GetValue(form));
                    form.DialogResult = Resposta(Mensagens.Last());
                }
                else if (form is frmCaptura captura && captura.Visible)
                {
                    captura.TxtSenha.Text = Senha;
                    captura.BtnOk.PerformClick();
                }
                else if (form is frmConfig config && config.Visible)
                {
                    // continue moves on to the next open form, skipping the field filling below.
                    if (Config == null) { config.Close(); continue; }
                    config.TxtLogin.Text = Config.LoginCliente;
                    config.TxtSenha.Text = Config.SenhaCliente;
                    config.TxtNome.Text = Config.NomeCliente;
                    config.TxtEndpoint.Text = Config.Endpoint;
                    config.TxtServidor.Text = Config.Servidor;
                    config.ChkDescontoClasse.Checked = Config.DescontoClasse;
                    config.BtnOk.PerformClick();
                }
            }
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
        }
    }
}
