' Each test starts the built program as users do, mono pvt020101m.exe IN OUT, in a folder of its own,
' with a stand-in pinpad file "pad" whose serial number is SER1.
Public Class CargaDeLlavesTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own randomly named temporary folder, and Dispose deletes it with
    ''' everything in it, so no two tests share an input, output or pad file.
    ''' </summary>
    Private ReadOnly sCarpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(sCarpeta)
        ' The pad file starts with only the serial line, so a later check that the whole file
        ' equals {"SER1"} shows that no key line was appended.
        File.WriteAllText(Ruta("pad"), "SER1" & Environment.NewLine)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sCarpeta, True)
    End Sub

    Private Function Ruta(ByVal sNombre As String) As String
        Return Path.Combine(sCarpeta, sNombre)
    End Function

    Private Function Entrada(ByVal sTipo As String, Optional ByVal sPuerto As String = "pad", Optional ByVal sUsuario As String = "user1") As String
        ' The input is NAME|value lines. CONTROL_NUMBER is not among them, so the control number
        ' in the output comes from the program. Passing an empty sUsuario leaves USER empty, which
        ' makes updateMasterKey throw before it writes anything.
        Dim aLineas() As String = {"PINPAD_TYPE|" & sTipo, "PORT|" & sPuerto, "BAUD_RATE|19200", "PARITY|N", "DATA_BITS|8", "STOP_BITS|1",
            "USER|" & sUsuario, "PASSWORD|secret", "MERCHANT_ID|7654321", "BANORTE_URL|https://bank.invalid/keys"}
        File.WriteAllText(Ruta("in.txt"), String.Join(Environment.NewLine, aLineas))
        Return Ruta("in.txt")
    End Function

    ' Starts the program, waits for its window to close by itself, and returns the output file.
    Private Function Ejecuta(ByVal sSalida As String, ParamArray aArgumentos() As String) As String
        Dim sPrograma As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pvt020101m.exe")
        ' Each argument is wrapped in double quotes so that paths containing spaces stay single
        ' arguments; quotes inside an argument are not escaped.
        Dim oInicio As New ProcessStartInfo("mono", String.Join(" ", {sPrograma}.Concat(aArgumentos).Select(Function(s) """" & s & """"))) With {
            .WorkingDirectory = sCarpeta, .UseShellExecute = False}
        Using oProceso As Process = Process.Start(oInicio)
            ' A run gets at most 60 s before it is killed; the assertion passes only on a normal
            ' exit with code 0.
            If Not oProceso.WaitForExit(60000) Then oProceso.Kill()
            Assert.True(oProceso.HasExited AndAlso oProceso.ExitCode = 0, "the program did not end by itself")
        End Using
        ' Nothing means no output file was written, which the unwritable-output test checks for.
        Return If(File.Exists(sSalida), File.ReadAllText(sSalida), Nothing)
    End Function

    <Theory>
    <InlineData("vx810")>
    <InlineData("VX820")>
    Public Sub CargaLaLlaveYEscribeElNumeroDeControl(ByVal sTipo As String)
        Dim sSalida As String = Ejecuta(Ruta("out.txt"), Entrada(sTipo), Ruta("out.txt"))

        ' For output "OK|SER1C12345678901234" plus one LF, Substring(3) drops "OK|" and Trim drops
        ' the newline, leaving "SER1C12345678901234". The pad must then hold exactly that as
        ' KEY|SER1C12345678901234|7654321. The pattern also requires an LF line ending and nothing
        ' after it.
        Assert.Matches("^OK\|SER1C\d{14}\n$", sSalida)
        Assert.Equal({"SER1", "KEY|" & sSalida.Substring(3).Trim() & "|7654321"}, File.ReadAllLines(Ruta("pad")))
    End Sub

    <Fact>
    Public Sub SinDosArgumentosEscribeE0003EnLaCarpetaDeTrabajo()
        ' With only the input argument, the error goes to pvt020101m.txt in the working directory,
        ' which is the test folder.
        Assert.StartsWith("ERROR|E0003", Ejecuta(Ruta("pvt020101m.txt"), Entrada("vx810")))
    End Sub

    <Fact>
    Public Sub UnTipoDePinpadDesconocidoDaE0001()
        Assert.StartsWith("ERROR|E0001 No se reconoce el tipo de pinpad: vx999 /", Ejecuta(Ruta("out.txt"), Entrada("vx999"), Ruta("out.txt")))
    End Sub

    <Fact>
    Public Sub UnaEntradaIlegibleDaE0031()
        Assert.StartsWith("ERROR|E0031", Ejecuta(Ruta("out.txt"), Ruta("missing.txt"), Ruta("out.txt")))
    End Sub

    <Theory>
    <InlineData("vx810", "E0010")>
    <InlineData("vx820", "E0020")>
    Public Sub SinPinpadEnElPuertoDaError(ByVal sTipo As String, ByVal sCodigo As String)
        ' No file named "nopad" exists in the folder, so prepareDevice throws; the expected code
        ' depends on the model, E0010 for vx810 and E0020 for vx820.
        Assert.StartsWith("ERROR|" & sCodigo, Ejecuta(Ruta("out.txt"), Entrada(sTipo, "nopad"), Ruta("out.txt")))
    End Sub

    <Theory>
    <InlineData("vx810", "E0012")>
    <InlineData("vx820", "E0022")>
    Public Sub ElBancoRechazaSinUsuario(ByVal sTipo As String, ByVal sCodigo As String)
        Assert.StartsWith("ERROR|" & sCodigo, Ejecuta(Ruta("out.txt"), Entrada(sTipo, sUsuario:=""), Ruta("out.txt")))
        Assert.Equal({"SER1"}, File.ReadAllLines(Ruta("pad")))
    End Sub

    ' E0040 is only shown in the window; the run stops before the pinpad is touched.
    <Fact>
    Public Sub UnaSalidaQueNoSePuedeCrearDetieneLaCarga()
        ' The folder nodir does not exist, so the output cannot be created.
        Assert.Null(Ejecuta(Ruta("nodir/out.txt"), Entrada("vx810"), Ruta("nodir/out.txt")))
        Assert.Equal({"SER1"}, File.ReadAllLines(Ruta("pad")))
    End Sub

    ' The input file is a pipe, so the run waits on it, window up, until the input is written: once
    ' the window is seen, or after 20 s.
    <Fact>
    Public Sub LaVentanaSeVeMientrasTrabaja()
        Dim sEntrada As String = Entrada("vx810")
        Dim sLineas As String = File.ReadAllText(sEntrada)
        File.Delete(sEntrada)
        ' Opening a named pipe for reading blocks until a writer opens it, which keeps the program
        ' waiting with its window open.
        Process.Start("mkfifo", """" & sEntrada & """").WaitForExit()
        Dim oVista As Task(Of Boolean) = Task.Run(Function()
                                                      Dim bVista As Boolean = False
                                                      Dim oReloj As Stopwatch = Stopwatch.StartNew()
                                                      ' The check polls every 200 ms. The input is written
                                                      ' whether or not the window was seen, so the program
                                                      ' is never left blocked on the pipe.
                                                      Do Until bVista OrElse oReloj.Elapsed.TotalSeconds > 20
                                                          Threading.Thread.Sleep(200)
                                                          bVista = VentanaVisible()
                                                      Loop
                                                      File.WriteAllText(sEntrada, sLineas)
                                                      Return bVista
                                                  End Function)

        Assert.Matches("^OK\|SER1C", Ejecuta(Ruta("out.txt"), sEntrada, Ruta("out.txt")))
        Assert.True(oVista.Wait(30000) AndAlso oVista.Result, "the window was not shown while it worked")
    End Sub

    Private Function VentanaVisible() As Boolean
        ' xwininfo looks up the window by its title; its output contains "IsViewable" only while
        ' that window is mapped on screen.
        Dim oInicio As New ProcessStartInfo("xwininfo", "-name ""Carga de llaves""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using oProceso As Process = Process.Start(oInicio)
            Dim sSalida As String = oProceso.StandardOutput.ReadToEnd()
            oProceso.WaitForExit()
            Return sSalida.Contains("IsViewable")
        End Using
    End Function

    <Fact>
    Public Sub LaVentanaMuestraLaImagen()
        Using oForma As New pvt020101m.Form1()
            ' Form1 is built inside the test process. Single fails unless there is exactly one
            ' PictureBox, and its image must be 300 by 117.
            Assert.Equal(New Drawing.Size(300, 117), oForma.Controls.OfType(Of Windows.Forms.PictureBox).Single().Image.Size)
        End Using
    End Sub

End Class
