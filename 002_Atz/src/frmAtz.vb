Imports System.IO
Imports Ionic.Zip


Public Class frmAtz

    ' Variaveis
    Dim MyPath As String = Application.StartupPath

    ''' <summary>
    ''' Reads one "!"-separated line from Atz.txt in the startup folder and deletes that file. It
    ''' then branches on the first field. "Terminal" refreshes the local executable and its listed
    ''' files from a folder path. "Abcfarma" downloads and unpacks a zip. Any other name downloads
    ''' its own zip, moves the current .exe aside, unpacks, can mirror the result to a share, and
    ''' starts it. Every path through this handler ends the process.
    ''' </summary>
    Private Sub frmAtz_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown

        Me.Cursor = Cursors.AppStarting
        ' DoEvents inside Pause lets the form paint before the blocking work starts.
        Call Pause(0.5)

        ' Validações Iniciais
        If Not System.IO.File.Exists(MyPath & "\Atz.txt") Then
            ' The process stops right here with End, before any file is touched.
            Call MsgBox("Arquivo de Dados Não Encontrado", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Sistemas Exemplo ATZ")
            End
        End If

        Dim DadosAtz As String = ""
        Dim Programa As String
        Dim vdPath As String
        Dim vdUsuario As String
        Dim vdDescricao As String
        Dim vdSenha As String
        Dim vlComputador As String
        Dim vlShare As String
        Dim vlMeuComputador As String
        Try
            Dim CarregaAtz As New StreamReader(MyPath & "\Atz.txt")

            ' An empty Atz.txt gives Nothing from ReadLine, which becomes "". "".Split yields one
            ' empty element, so every field below is "" and Programa falls into Case Else.
            DadosAtz = If(CarregaAtz.ReadLine, "")

            CarregaAtz.Dispose()
            CarregaAtz.Close()
            CarregaAtz = Nothing

            Call Pause(0.5)
            ' The data file is consumed, so launching again without a fresh Atz.txt stops at the
            ' check above.
            Call System.IO.File.Delete(MyPath & "\Atz.txt")
        Catch EX As Exception
            Me.Cursor = Cursors.Default
            Call MsgBox(EX.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "ERRO")
            End
        End Try

        ' Example: "App!\\srv\dir!u!p!Desc!LOCALHOST" gives Programa "App", vdPath "\\srv\dir",
        ' vdUsuario "u", vdSenha "p", vdDescricao "Desc" and vlComputador "LOCALHOST". Fields
        ' missing at the end come back as "".
        Programa = PosVt(DadosAtz, 0, "!")
        vdPath = PosVt(DadosAtz, 1, "!")
        vdUsuario = PosVt(DadosAtz, 2, "!")
        vdSenha = PosVt(DadosAtz, 3, "!")
        vdDescricao = PosVt(DadosAtz, 4, "!")
        vlComputador = PosVt(DadosAtz, 5, "!")

        vlMeuComputador = Environment.MachineName
        ' Mapping LOCALHOST to this machine's name makes the share copy further down skip, since
        ' that copy only runs when the two names differ.
        If vlComputador.ToUpper = "LOCALHOST" Then vlComputador = vlMeuComputador


        Try

            Select Case Programa
                Case "Terminal"

                    ' File.Move throws if the destination exists, so the previous backup is
                    ' removed first.
                    If System.IO.File.Exists(MyPath & "\RenteriaSist.old") Then
                        Call System.IO.File.Delete(MyPath & "\RenteriaSist.old")
                        Call Pause(1)
                    End If


                    ' Renaming the executable frees its name for the fresh copy. If a later step
                    ' throws, the Catch block moves the .old back when no new .exe exists.
                    Call System.IO.File.Move(MyPath & "\RenteriaSist.exe", MyPath & "\RenteriaSist.old")
                    Call Pause(1)

                    ' Copia o RenteriaSist do servidor
                    If System.IO.File.Exists(vdPath & "\Libs.txt") Then
                        ' The first line of Libs.txt names files separated by "|". For example,
                        ' "a.dll|b.dll" copies both from vdPath into the startup folder. Local
                        ' copies are deleted first because File.Copy here does not overwrite.
                        Dim ArqAux As New StreamReader(vdPath & "\Libs.txt")

                        Dim Lista As String = ArqAux.ReadLine()
                        Dim vtLista() As String = Lista.Split("|")

                        For i As Integer = 0 To UBound(vtLista)
                            If System.IO.File.Exists(MyPath & "\" & vtLista(i)) Then
                                Call System.IO.File.Delete(MyPath & "\" & vtLista(i))
                                Call Pause(0.5)

                            End If
                            Call System.IO.File.Copy(vdPath & "\" & vtLista(i), MyPath & "\" & vtLista(i))

                        Next i

                        ArqAux.Dispose()
                        ArqAux.Close()
                        ArqAux = Nothing
                    End If

                    ' Windows paths ignore case, so this copy lands on the name freed by the
                    ' rename above.
                    Call System.IO.File.Copy(vdPath & "\RENTERIASist.exe", MyPath & "\RENTERIASist.exe")
                    Call Pause(1)

                    ' Executa RenteriaSist
                    Call Shell(Path.Combine(MyPath, "RENTERIASist.exe"), AppWinStyle.MinimizedFocus)
                ' This case only fetches and unpacks files; no executable is renamed or started.
                Case "Abcfarma"

                    LblMens.Text = "<div align='center'><b><font size='+6'>Recebendo Dados<font color='#B02B2C'> Por Favor Aguarde...</font></font></b></div>"

                    ' Pause(0) still runs DoEvents, so the new label text can paint before the
                    ' download blocks the thread.
                    Call Pause(0)

                    ' Leftovers are removed because the download below is called with overwrite
                    ' set to False. The download itself uses a 100000 ms timeout and shows the
                    ' progress UI.
                    If System.IO.File.Exists(MyPath & "\Atp.zip") Then
                        Call System.IO.File.Delete(MyPath & "\Atp.zip")
                        Call Pause(0)
                    End If

                    If System.IO.File.Exists(MyPath & "\Atp.xml") Then
                        Call System.IO.File.Delete(MyPath & "\Atp.xml")
                        Call Pause(0)
                    End If

                    ' Baixa o arquivo de atualização
                    My.Computer.Network.DownloadFile(vdPath, MyPath & "\Atp.zip", vdUsuario, vdSenha, False, 100000, True, FileIO.UICancelOption.DoNothing)
                    Call Pause(1)

                    ' Validação
                    If Not System.IO.File.Exists(MyPath & "\Atp.zip") Then
                        ' A download cancelled in its dialog does nothing rather than throw, so a
                        ' missing zip is caught by this check.
                        Me.Cursor = Cursors.Default
                        Call MsgBox("Arquivo de Atualização Não Encontrado", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Sistemas Exemplo ATZ")
                        End

                    End If

                    ' Descompacta o Arquivo 
                    Call Descompacta(MyPath & "\Atp.zip")
                    Call Pause(1)

                    ' Deleta o arquivo zip baixado
                    Call System.IO.File.Delete(MyPath & "\Atp.zip")
                Case Else
                    ' Any other name lands here, including "" from an empty data file.
                    LblMens.Text = "<div align='center'><b><font size='+6'>Atualizando o " & vdDescricao & "<font color='#B02B2C'> Por Favor Aguarde...</font></font></b></div>"

                    Call Pause(1)

                    ' With an empty path nothing is downloaded, and the update relies on a zip
                    ' with the program's name already in the startup folder.
                    If vdPath <> "" Then
                        ' baixa o arquivo de atualização

                        If System.IO.File.Exists(MyPath & "\" & Programa & ".zip") Then
                            Call System.IO.File.Delete(MyPath & "\" & Programa & ".zip")
                            Call Pause(1)

                        End If

                        ' Overwrite is off here too, which is why the old zip was deleted first.
                        Call My.Computer.Network.DownloadFile(vdPath, MyPath & "\" & Programa & ".zip", vdUsuario, vdSenha, False, 100000, True, FileIO.UICancelOption.DoNothing)
                        Call Pause(1)


                    End If

                    ' Validação
                    If Not System.IO.File.Exists(MyPath & "\" & Programa & ".zip") Then
                        Me.Cursor = Cursors.Default
                        Call MsgBox("Arquivo de Atualização Não Encontrado", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Sistemas Exemplo ATZ")
                        End

                    End If

                    ' Renomeia o aplicativo para excluido

                    If System.IO.File.Exists(MyPath & "\" & Programa & ".old") Then
                        Call System.IO.File.Delete(MyPath & "\" & Programa & ".old")
                        Call Pause(1)
                    End If

                    ' The executable is renamed only after the zip is confirmed present, so a
                    ' missing zip leaves it untouched.
                    Call System.IO.File.Move(MyPath & "\" & Programa & ".exe", MyPath & "\" & Programa & ".old")
                    Call Pause(1)

                    ' Descompacta o Arquivo a ser atualizado
                    Call Descompacta(MyPath & "\" & Programa & ".zip")
                    ' Descompacta overwrites existing files, so the new .exe must come out of the
                    ' zip.
                    Call Pause(1)

                    ' Deleta o arquivo zip baixado
                    Call System.IO.File.Delete(MyPath & "\" & Programa & ".zip")

                    ' Validação
                    If Not System.IO.File.Exists(MyPath & "\" & Programa & ".exe") Then
                        ' If the zip held no .exe with the program's name, the process ends with
                        ' the .old file left in place.
                        Me.Cursor = Cursors.Default
                        Call MsgBox("Arquivo " & Programa & ".exeNão Encontrado", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Sistemas Exemplo ATZ")
                        End

                    End If

                    ' Mirrors the refreshed executable and its listed files to
                    ' \\computer\RENTERIASist, keeping the same .old backup scheme as locally.
                    If Programa = "RENTERIASist" And vlMeuComputador <> vlComputador Then

                        ' Copia o RenteriaSist para o servidor
                        vlShare = "\\" & vlComputador & "\RENTERIASist"

                        If System.IO.File.Exists(vlShare & "\" & Programa & ".old") Then
                            Call System.IO.File.Delete(vlShare & "\" & Programa & ".old")
                            Call Pause(1)
                        End If

                        If System.IO.File.Exists(vlShare & "\" & Programa & ".exe") Then
                            Call System.IO.File.Move(vlShare & "\" & Programa & ".exe", vlShare & "\" & Programa & ".old")
                            Call Pause(1)
                        End If

                        ' Here the list is read from the startup folder rather than from vdPath. A
                        ' listed file missing locally only shows a message, and the loop
                        ' continues.
                        If System.IO.File.Exists(MyPath & "\Libs.txt") Then

                            If System.IO.File.Exists(vlShare & "\Libs.txt") Then
                                Call System.IO.File.Delete(vlShare & "\Libs.txt")
                                Call Pause(1)
                            End If

                            Dim ArqAux As New StreamReader(MyPath & "\Libs.txt")

                            Dim Lista As String = ArqAux.ReadLine()
                            Dim vtLista() As String = Lista.Split("|")

                            For i As Integer = 0 To UBound(vtLista)
                                If System.IO.File.Exists(MyPath & "\" & vtLista(i)) Then
                                    If System.IO.File.Exists(vlShare & "\" & vtLista(i)) Then
                                        Call System.IO.File.Delete(vlShare & "\" & vtLista(i))
                                        Call Pause(1)
                                    End If
                                    Call System.IO.File.Copy(MyPath & "\" & vtLista(i), vlShare & "\" & vtLista(i))
                                    Call Pause(0.5)

                                Else
                                    Call MsgBox("Arquivo " & vtLista(i) & " Não Encontrado", MsgBoxStyle.Critical)

                                End If
                            Next i

                            ArqAux.Dispose()
                            ArqAux.Close()
                            ArqAux = Nothing
                            ' Libs.txt itself is copied after every listed file has been handled.
                            Call System.IO.File.Copy(MyPath & "\Libs.txt", vlShare & "\Libs.txt")
                            Call Pause(1)
                        End If

                        ' The executable is copied last, after the old one on the share was moved
                        ' to .old.
                        Call System.IO.File.Copy(MyPath & "\" & Programa & ".exe", vlShare & "\" & Programa & ".exe")
                        Call Pause(1)

                    End If

                    ' Executa o aplicativo atualizado
                    Call Shell(Path.Combine(MyPath, Programa & ".exe") & IIf(Programa.ToLower = "mcfpop", " 1", ""), AppWinStyle.MinimizedFocus)
            End Select


        Catch EX As Exception
            ' Any exception in the branches lands here. "Terminal" renamed RenteriaSist, so the
            ' name is switched before the restore. The .old is moved back only when no .exe exists
            ' and a .old does.
            Me.Cursor = Cursors.Default
            ' Volta o executavel renomeado se o novo nao chegou
            If Programa = "Terminal" Then Programa = "RenteriaSist"
            If Not System.IO.File.Exists(MyPath & "\" & Programa & ".exe") And System.IO.File.Exists(MyPath & "\" & Programa & ".old") Then
                Call System.IO.File.Move(MyPath & "\" & Programa & ".old", MyPath & "\" & Programa & ".exe")
            End If
            Call MsgBox(EX.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Sistemas Exemplo ATZ")
        End Try

        ' Reached both after success and after the error message, so the program always exits
        ' here.
        Me.Cursor = Cursors.Default

        Call Application.Exit()
        End


    End Sub
    ''' <summary>
    ''' Opens the zip and extracts every entry into the startup folder, silently overwriting files
    ''' already there.
    ''' </summary>
    Sub Descompacta(ByVal ArqZip As String)

        Using ZipArquivo As ZipFile = ZipFile.Read(ArqZip)
            For Each Arquivo As ZipEntry In ZipArquivo
                Arquivo.Extract(MyPath & "\", ExtractExistingFileAction.OverwriteSilently)
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Seconds are turned into milliseconds, for example 0.5 becomes 500. Pending messages are
    ''' processed once, and the thread then sleeps, so the form does not respond during the wait.
    ''' </summary>
    Sub Pause(ByVal Intervalo As Single)

        Intervalo *= 1000
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(Intervalo)
    End Sub
    ''' <summary>
    ''' Splits on the first character of Sep only and returns element Pos. A position past the last
    ''' element returns "", for example PosVt("a!b", 5, "!") gives "".
    ''' </summary>
    Function PosVt(ByVal strVet As String, ByVal Pos As Integer, Optional ByVal Sep As String = "|") As String

        Dim strVetTotal() As String = strVet.Split(CChar(Sep))
        If Pos > UBound(strVetTotal) Then Return ""
        Return strVetTotal(Pos)

    End Function

End Class
