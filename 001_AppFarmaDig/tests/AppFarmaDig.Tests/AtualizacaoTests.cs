/*
 * Drives the program's update path end to end. A program folder is made from copies of the test
 * binaries, and a copy of Atz.exe is zipped as AppFarmaDig.exe and stored as Base64 in Rallalin's
 * Parametros row. A row with version 1.2.6 and empty data must leave the form processing and write
 * no Atz.txt. With 1.2.7 and the zip, the real program runs under Mono and must exit cleanly.
 * Afterwards the folder must hold the old executable as AppFarmaDig.old, the new bytes as
 * AppFarmaDig.exe, and a running process started from it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using Xunit;

namespace AppFarmaDig.Tests
{
    public class AtualizacaoTests
    {
        [Fact]
        public void Inicio_VersaoNovaPassaAoAtzEncerraOProgramaEOAtzOTroca_IgualSegue()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                {
                    string pasta = Path.Combine(amb.Temp, "programa");
                    Directory.CreateDirectory(pasta);
                    var bin = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                    // The A*.exe* pattern also takes files such as AppFarmaDig.exe.config next to
                    // the executables.
                    foreach (var arq in bin.GetFiles("System.*.dll").Concat(bin.GetFiles("D*.dll")).Concat(bin.GetFiles("N*.dll")).Concat(bin.GetFiles("A*.exe*")))
                        arq.CopyTo(Path.Combine(pasta, arq.Name));
                    byte[] antiga = File.ReadAllBytes(Path.Combine(pasta, "AppFarmaDig.exe"));
                    // The new version is any program that stays open: a copy of Atz, which waits on its message.
                    byte[] nova = File.ReadAllBytes(Path.Combine(pasta, "Atz.exe"));
                    var zip = new MemoryStream();
                    // The archive must be disposed before zip.ToArray so its central directory is
                    // written. leaveOpen keeps the MemoryStream usable after that.
                    using (var arquivo = new ZipArchive(zip, ZipArchiveMode.Create, true))
                    using (var entrada = arquivo.CreateEntry("AppFarmaDig.exe").Open())
                        entrada.Write(nova, 0, nova.Length);
                    var central = amb.Banco("Rallalin");

                    central.ExecutaSql("INSERT INTO Parametros (VersaoFarmaDig) VALUES ('{\"Versao\":\"1.2.6\",\"Dados\":\"\"}')", '|');
                    var form = new frmPrincipal();
                    // myPath points the form's file checks at the copied folder instead of the
                    // test binaries.
                    Ambiente.DefineCampo(form, "myPath", pasta);
                    Ambiente.Chama(form, "VerificaAtualizacoes");
                    Assert.Equal("Em Processamento...", form.LblInfo.Text);
                    Assert.False(File.Exists(Path.Combine(pasta, "Atz.txt")));

                    // Updates the single row written by the INSERT above, now with the zip bytes
                    // as Base64 in Dados.
                    central.ExecutaSql("UPDATE Parametros SET VersaoFarmaDig = '{\"Versao\":\"1.2.7\",\"Dados\":\"" + Convert.ToBase64String(zip.ToArray()) + "\"}'", '|');
                    // The separate process needs both of these: the server line in Config.ini
                    // under Temp, and a configuration row in MCDados.
                    amb.EscreveConfigIni(Ambiente.Sql);
                    amb.GravaConfiguracao("farma123");
                    // As on a pharmacy's desktop: a system tray holds the program's icon.
                    var bandeja = Process.Start(new ProcessStartInfo("trayer") { UseShellExecute = false });
                    // exec makes the waited-on process mono itself, not the shell. Output goes to
                    // saida.txt in the working folder, Temp.
                    var programa = Process.Start(new ProcessStartInfo("sh", "-c 'exec mono \"" + pasta + "/AppFarmaDig.exe\" > saida.txt 2>&1'") { UseShellExecute = false });
                    try
                    {
                        // Up to 90 s for the old program to hand over and quit.
                        Assert.True(programa.WaitForExit(90000), "the old AppFarmaDig did not end");
                        Assert.Equal(0, programa.ExitCode);
                        Assert.DoesNotContain("FATAL", File.ReadAllText(Path.Combine(amb.Temp, "saida.txt")));
                    }
                    finally
                    {
                        // Runs even when an assertion fails, so neither process outlives the test.
                        if (!programa.HasExited) programa.Kill();
                        bandeja.Kill();
                    }
                    // Up to 300 × 100 ms, about 30 s, for the zip and Atz.txt to disappear. The
                    // loop ends early once both are gone; otherwise the checks below run anyway.
                    for (int i = 0; i < 300 && (File.Exists(Path.Combine(pasta, "AppFarmaDig.zip")) || File.Exists(Path.Combine(pasta, "Atz.txt"))); i++) Thread.Sleep(100);
                    Assert.Equal(antiga, File.ReadAllBytes(Path.Combine(pasta, "AppFarmaDig.old")));
                    Assert.Equal(nova, File.ReadAllBytes(Path.Combine(pasta, "AppFarmaDig.exe")));
                    // The same call proves a process from the new executable is running and kills
                    // it, so it does not outlive the test.
                    Assert.True(Ambiente.EncerraProcesso(pasta, "AppFarmaDig.exe"), "the new AppFarmaDig.exe was not started");
                }
            });
        }
    }
}
