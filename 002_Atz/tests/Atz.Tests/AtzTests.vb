''' <summary>
''' Each test runs Atz.exe as its own process in a fresh Pasta folder, writes an Atz.txt line whose
''' fields are separated by "!", and then checks the files Atz leaves behind. When Atz succeeds, it
''' exits, and the new program it starts is found and killed through EncerraProcesso. When Atz
''' fails, it stays blocked on a message, so the test sees it still running after a timeout and
''' kills it. The "new" program inside each zip is Atz.exe's own bytes, so the result can be
''' compared byte for byte and the started program is a real executable.
''' </summary>
Public Class AtzTests

    Private Shared Sub Termina(atz As Process)
        ' This caps the wait at 60 s. A timeout fails the test with this message rather than
        ' hanging the run.
        Assert.True(atz.WaitForExit(60000), "Atz did not end")
    End Sub

    <Fact>
    Public Sub AtualizaOProgramaPeloZipETrocaOExe()
        Using p As New Pasta()
            File.WriteAllText(p.Arquivo("Prog.exe"), "velho")
            File.WriteAllBytes(p.Arquivo("Prog.zip"), Pasta.Zip("Prog.exe", p.Atz))
            ' The fields are name, URL, user, password and version, as in the download test. The
            ' three fields in the middle are empty here, so Atz uses the Prog.zip already in the
            ' folder.
            Dim atz = p.Roda("Prog!!!!Prog 2.0")
            Termina(atz)
            Assert.Equal("velho", File.ReadAllText(p.Arquivo("Prog.old")))
            Assert.Equal(p.Atz, File.ReadAllBytes(p.Arquivo("Prog.exe")))
            ' A successful update removes both the zip and the consumed Atz.txt.
            Assert.False(File.Exists(p.Arquivo("Prog.zip")) OrElse File.Exists(p.Arquivo("Atz.txt")))
            Assert.True(p.EncerraProcesso("Prog.exe"), "the new Prog.exe was not started")
        End Using
    End Sub

    <Fact>
    Public Sub SemAtzTxtOuSemZipAvisaENaoTocaNoPrograma()
        Using p As New Pasta()
            File.WriteAllText(p.Arquivo("Prog.exe"), "velho")
            ' Nothing means no Atz.txt is written. Atz still running after 5 s is taken as Atz
            ' showing its message.
            Dim atz = p.Roda(Nothing)
            Assert.False(atz.WaitForExit(5000), "Atz should wait on its message")
            atz.Kill()

            atz = p.Roda("Prog!!!!Prog 2.0")
            Assert.False(atz.WaitForExit(8000), "Atz should wait on its message")
            atz.Kill()
            ' Atz.txt is consumed even though the zip is missing, while Prog.exe is untouched and
            ' no backup is made.
            Assert.False(File.Exists(p.Arquivo("Atz.txt")))
            Assert.Equal("velho", File.ReadAllText(p.Arquivo("Prog.exe")))
            Assert.False(File.Exists(p.Arquivo("Prog.old")))
        End Using
    End Sub

    <Fact>
    Public Sub BaixaOZipComUsuarioESenhaEAtualiza()
        Using p As New Pasta()
            File.WriteAllText(p.Arquivo("Prog.exe"), "velho")
            p.Servidas("Prog.zip") = Pasta.Zip("Prog.exe", p.Atz)
            ' With the credentials filled in, the zip comes from Pasta's local server, which
            ' answers 401 to any other user or password.
            Dim atz = p.Roda("Prog!http://127.0.0.1:" & Pasta.Porta & "/Prog.zip!" & Pasta.Usuario & "!" & Pasta.Senha & "!Prog 2.0")
            Termina(atz)
            Assert.Equal("velho", File.ReadAllText(p.Arquivo("Prog.old")))
            Assert.Equal(p.Atz, File.ReadAllBytes(p.Arquivo("Prog.exe")))
            Assert.False(File.Exists(p.Arquivo("Prog.zip")))
            Assert.True(p.EncerraProcesso("Prog.exe"), "the new Prog.exe was not started")
        End Using
    End Sub

    <Fact>
    Public Sub TerminalCopiaOSistemaEAsBibliotecasDoServidorEInicia()
        Using p As New Pasta()
            Dim servidor = p.Arquivo("servidor")
            Directory.CreateDirectory(servidor)
            ' Libs.txt names the libraries separated by "|". The local lib1.dll holds "antiga" so
            ' the test can prove it gets overwritten.
            File.WriteAllText(Path.Combine(servidor, "Libs.txt"), "lib1.dll|lib2.dll" & vbCrLf)
            File.WriteAllText(Path.Combine(servidor, "lib1.dll"), "um")
            File.WriteAllText(Path.Combine(servidor, "lib2.dll"), "dois")
            ' The local name differs in case from the server's RENTERIASist.exe. The backup keeps
            ' the local name, while the new copy keeps the server's name.
            File.WriteAllText(p.Arquivo("RenteriaSist.exe"), "velho")
            File.WriteAllText(p.Arquivo("lib1.dll"), "antiga")

            ' No RENTERIASist.exe on the server: the message shows and the old program is put back.
            Dim atz = p.Roda("Terminal!" & servidor)
            Assert.False(atz.WaitForExit(10000), "Atz should wait on its message")
            atz.Kill()
            Assert.Equal("velho", File.ReadAllText(p.Arquivo("RenteriaSist.exe")))

            File.WriteAllBytes(Path.Combine(servidor, "RENTERIASist.exe"), p.Atz)
            Termina(p.Roda("Terminal!" & servidor))
            Assert.Equal("velho", File.ReadAllText(p.Arquivo("RenteriaSist.old")))
            Assert.Equal("um|dois", File.ReadAllText(p.Arquivo("lib1.dll")) & "|" & File.ReadAllText(p.Arquivo("lib2.dll")))
            Assert.Equal(p.Atz, File.ReadAllBytes(p.Arquivo("RENTERIASist.exe")))
            Assert.True(p.EncerraProcesso("RENTERIASist.exe"), "RENTERIASist.exe was not started")
        End Using
    End Sub

    <Fact>
    Public Sub AbcfarmaBaixaEDescompactaATabela()
        Using p As New Pasta()
            ' The zip holds Atp.xml, which replaces the local "antiga" copy. This command line has
            ' only four fields and no version.
            p.Servidas("Atp.zip") = Pasta.Zip("Atp.xml", Text.Encoding.UTF8.GetBytes("<precos/>"))
            File.WriteAllText(p.Arquivo("Atp.xml"), "antiga")
            Termina(p.Roda("Abcfarma!http://127.0.0.1:" & Pasta.Porta & "/Atp.zip!" & Pasta.Usuario & "!" & Pasta.Senha))
            Assert.Equal("<precos/>", File.ReadAllText(p.Arquivo("Atp.xml")))
            Assert.False(File.Exists(p.Arquivo("Atp.zip")))
        End Using
    End Sub
End Class
