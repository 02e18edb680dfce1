Imports System.IO.Compression
Imports System.Net
Imports System.Threading

''' <summary>
''' A folder holding Atz.exe and its libraries, where Atz runs as its own process (it ends with End),
''' and a local HTTP server, with basic authentication, for its downloads.
''' </summary>
Public NotInheritable Class Pasta
    Implements IDisposable

    ''' <summary>
    ''' The port is fixed, so only one Pasta can listen at a time.
    ''' </summary>
    Public Const Porta As Integer = 18086
    Public Const Usuario As String = "usuario"
    Public Const Senha As String = "senha"
    ''' <summary>
    ''' A GUID makes the folder unique per instance. Dispose deletes it recursively.
    ''' </summary>
    Public ReadOnly Caminho As String = Path.Combine(Path.GetTempPath(), "atz-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Maps a request path without its leading slash to the bytes sent back, e.g. "/Prog.zip"
    ''' serves Servidas("Prog.zip"). Tests fill it before running Atz.
    ''' </summary>
    Public ReadOnly Servidas As New Dictionary(Of String, Byte())
    Private ReadOnly ouvinte As New HttpListener()

    Public Sub New()
        Directory.CreateDirectory(Caminho)
        Dim bin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Only these files are copied from the test's bin folder, so Atz can load its
        ' dependencies.
        For Each arq In bin.GetFiles("System.*.dll").Concat(bin.GetFiles("D*.dll")).Concat(bin.GetFiles("Atz.exe"))
            arq.CopyTo(Path.Combine(Caminho, arq.Name))
        Next
        ouvinte.Prefixes.Add("http://127.0.0.1:" & Porta & "/")
        ' With Basic authentication, ctx.User carries an HttpListenerBasicIdentity holding the
        ' name and password checked in Serve.
        ouvinte.AuthenticationSchemes = AuthenticationSchemes.Basic
        ouvinte.Start()
        ' The thread is a background thread, so it does not keep the test host alive.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        While ouvinte.IsListening
            Dim ctx As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, and the return ends this
                ' thread.
                ctx = ouvinte.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim id = TryCast(ctx.User?.Identity, HttpListenerBasicIdentity)
            Dim nome = ctx.Request.Url.AbsolutePath.TrimStart("/"c)
            ' A missing or wrong credential gives 401 before the path is even looked up. An
            ' unknown path gives 404, and otherwise the default 200 is sent with the stored bytes.
            If id Is Nothing OrElse id.Name <> Usuario OrElse id.Password <> Senha Then
                ctx.Response.StatusCode = 401
            ElseIf Not Servidas.ContainsKey(nome) Then
                ctx.Response.StatusCode = 404
            Else
                ctx.Response.OutputStream.Write(Servidas(nome), 0, Servidas(nome).Length)
            End If
            ctx.Response.Close()
        End While
    End Sub

    Public ReadOnly Property Atz As Byte()
        Get
            ' The file is read on every access, and tests use these bytes both as the zipped
            ' payload and as the expected result.
            Return File.ReadAllBytes(Path.Combine(Caminho, "Atz.exe"))
        End Get
    End Property

    Public Function Arquivo(nome As String) As String
        Return Path.Combine(Caminho, nome)
    End Function

    Public Shared Function Zip(nome As String, dados As Byte()) As Byte()
        Dim ms As New MemoryStream()
        ' leaveOpen keeps ms usable after the archive is disposed. The archive finishes writing
        ' the zip when disposed, so ToArray comes after that.
        Using z As New ZipArchive(ms, ZipArchiveMode.Create, True)
            Using s = z.CreateEntry(nome).Open()
                s.Write(dados, 0, dados.Length)
            End Using
        End Using
        Return ms.ToArray()
    End Function

    ''' <summary>Writes Atz.txt and runs Atz.exe under Mono, as it is run after AppFarmaDig hands it an update.</summary>
    Public Function Roda(atzTxt As String) As Process
        ' Passing Nothing writes no Atz.txt, so Atz finds none.
        If atzTxt IsNot Nothing Then File.WriteAllText(Arquivo("Atz.txt"), atzTxt & vbCrLf)
        Dim psi As New ProcessStartInfo("mono", """" & Arquivo("Atz.exe") & """") With {.UseShellExecute = False}
        ' This is set in the test process before Start, so the child inherits it. Under Mono, all
        ' makes file paths match regardless of case, which the Terminal test needs.
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
        Return Process.Start(psi)
    End Function

    ''' <summary>Waits for a process started from programa in this folder and kills it.</summary>
    Public Function EncerraProcesso(programa As String) As Boolean
        ' Polls up to 300 times, 100 ms apart, for about 30 s, scanning Linux's /proc.
        For i = 1 To 300
            For Each processo In Directory.GetDirectories("/proc")
                Dim linha As String
                Try
                    ' cmdline separates arguments with NUL, which becomes a space here. Entries
                    ' that vanish or cannot be read are skipped.
                    linha = File.ReadAllText(Path.Combine(processo, "cmdline")).Replace(ChrW(0), " "c)
                Catch ex As Exception
                    Continue For
                End Try
                Dim pid As Integer
                ' Matching the full path limits the kill to programs in this folder. TryParse
                ' skips /proc entries whose names are not pids.
                If linha.Contains(Arquivo(programa)) AndAlso Integer.TryParse(Path.GetFileName(processo), pid) Then
                    Process.GetProcessById(pid).Kill()
                    Return True
                End If
            Next
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends Serve.
        ouvinte.Close()
        Directory.Delete(Caminho, True)
    End Sub
End Class
