' Loads a master key into a Vx810 or Vx820 pinpad, driven by two command-line arguments: an input
' parameter file and an output result file. When the form is shown it creates the output file,
' parses the pipe-delimited input into a pinpad type, a connection table and a command table, then
' calls the loader for that model. Every step appends a coded message to one error string passed
' ByRef, and an empty string at the end means success. The output file then receives "OK|" with
' the control number or "ERROR|" with the collected messages, and the form closes itself.
Imports Banorte.PinPad
Imports System.IO

Public Class Form1

    ' Runs once the window is shown, so each status message is seen while it works.
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        ' This default is kept only when the argument count is wrong, so the E0003 result is
        ' written to this relative path in the working directory.
        Dim sRutaArchivoOut As String = "pvt020101m.txt"
        Dim sError As String = ""
        Dim tParametros As New Hashtable
        Dim tConexion As New Hashtable
        Dim sPPType As String = ""
        Dim sNumControl As String = ""


        ' Index 0 of GetCommandLineArgs is the executable path, so a length of 3 means exactly two
        ' user arguments: the input path, then the output path.
        If (Environment.GetCommandLineArgs.Length = 3) Then

            Dim sRutaArchivoIn As String
            sRutaArchivoIn = Environment.GetCommandLineArgs(1)
            sRutaArchivoOut = Environment.GetCommandLineArgs(2)
            Call MensajeEstatus("Creando archivo de salida. Por favor espere.")
            ' If the output file cannot be created, the parameters are never read and the error
            ' branch below still tries to write to the same path.
            If (CreaArchivo(sRutaArchivoOut, sError)) Then
                Call MensajeEstatus("Extrayendo parámetros. Por favor espere.")
                If (ExtraeParametros(sRutaArchivoIn, sPPType, tConexion, tParametros, sError)) Then
                    Call MensajeEstatus("Cargando llaves. Por favor espere.")
                    ' The type is compared case-insensitively; with no PINPAD_TYPE line, sPPType
                    ' stays empty and E0001 is reported with a blank type.
                    If (sPPType.ToLower.Equals("vx810")) Then
                        Call CargarLlaveVx810(tConexion, tParametros, sNumControl, sError)
                    ElseIf (sPPType.ToLower.Equals("vx820")) Then
                        Call CargarLlaveVx820(tConexion, tParametros, sNumControl, sError)
                    Else
                        sError &= "E0001 No se reconoce el tipo de pinpad: " & sPPType & " / "
                    End If
                End If
            End If
        Else
            sError &= "E0003 Número de parámetros incorrecto. / "

        End If

        ' Success is judged only by the error string. If the pinpad reports an empty serial
        ' without throwing, no key is loaded, no error is added, and "OK|" is written with an
        ' empty control number.
        If (String.IsNullOrEmpty(sError)) Then
            Call MensajeEstatus("Carga de llaves exitosa! " & sNumControl)
            Try
                ' False replaces the file's contents instead of appending to them.
                My.Computer.FileSystem.WriteAllText(sRutaArchivoOut, "OK|" & sNumControl & Environment.NewLine, False)
            Catch ex As Exception
                TextBox1.ForeColor = Color.Red
                Call MensajeEstatus("Error al escribir el archivo de salida: " & ex.Message)
            End Try
        Else
            Call MensajeEstatus(sError)
            Try
                My.Computer.FileSystem.WriteAllText(sRutaArchivoOut, "ERROR|" & sError & Environment.NewLine, False)
            Catch ex As Exception
                Call MensajeEstatus("Error al escribir el archivo de salida " & ex.Message)
            End Try
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Prepares the device, reads its serial number, builds the control number, loads the master
    ''' key, and releases the device. Release runs even when reading the information or loading the
    ''' key fails, but not when preparation fails, because of the Exit Sub.
    ''' </summary>
    Public Sub CargarLlaveVx810(ByRef tConexion As Hashtable, ByRef tDatos As Hashtable, ByRef sNumControl As String, ByRef sError As String)
        Dim tInformation As Hashtable
        Dim vx810 As Vx810Segura
        Dim sPrefijoSucursal As String = ""

        vx810 = New Vx810Segura("EN")

        Try
            vx810.prepareDevice(tConexion)

        Catch ex As Exception
            sError &= "E0010 Error al preparar el dispositivo: " & ex.Message & " / "
            Exit Sub
        End Try

        tInformation = New Hashtable

        Try
            vx810.getInformation(tInformation)
            ' A Hashtable returns Nothing for a missing key, so an absent serial leaves the prefix
            ' empty and the key load is skipped.
            sPrefijoSucursal = tInformation.Item("SERIAL_NUMBER")
        Catch ex As Exception
            sError &= "E0011 Falla al obtener la información del pinpad: " & ex.Message & " / "
        End Try

        If (Not String.IsNullOrEmpty(sPrefijoSucursal)) Then
            ' Serial plus "C" plus a 14-digit local timestamp, so serial X7 yields X7C followed by
            ' 14 digits, 17 characters in all.
            sNumControl = sPrefijoSucursal & "C" & Format(Now, "yyyyMMddHHmmss")
            ' tDatos already holds the USER, PASSWORD, MERCHANT_ID and BANORTE_URL entries from
            ' the input file; these three entries complete the request sent to updateMasterKey.
            tDatos.Add("CONTROL_NUMBER", sNumControl)
            tDatos.Add("RESPONSE_LANGUAGE", "EN")
            tDatos.Add("SERIAL_NUMBER", sPrefijoSucursal)

            Try
                vx810.updateMasterKey(tDatos)
            Catch ex As Exception
                sError &= "E0012 Falla al cargar la llave en el pinpad:  " & ex.Message & " / "

            End Try

        End If

        Try
            vx810.releaseDevice()
        Catch ex As Exception
            sError &= "E0013 Error al liberar dispositivo:  " & ex.Message & " / "
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as the Vx810 loader, using the Vx820 class and E002x error codes.
    ''' </summary>
    Public Sub CargarLlaveVx820(ByRef tConexion As Hashtable, ByRef tDatos As Hashtable, ByRef sNumControl As String, ByRef sError As String)
        Dim tInformation As Hashtable
        Dim vx820 As Vx820Segura
        Dim sPrefijoSucursal As String = ""

        vx820 = New Vx820Segura("EN")

        Try
            vx820.prepareDevice(tConexion)

        Catch ex As Exception
            sError &= "E0020 Error al preparar el dispositivo: " & ex.Message & " / "
            Exit Sub
        End Try

        tInformation = New Hashtable

        Try
            vx820.getInformation(tInformation)
            sPrefijoSucursal = tInformation.Item("SERIAL_NUMBER")
        Catch ex As Exception
            sError &= "E0021 Falla al obtener la información del pinpad: " & ex.Message & " / "
        End Try


        If (Not String.IsNullOrEmpty(sPrefijoSucursal)) Then
            sNumControl = sPrefijoSucursal & "C" & Format(Now, "yyyyMMddHHmmss")
            tDatos.Add("CONTROL_NUMBER", sNumControl)
            tDatos.Add("RESPONSE_LANGUAGE", "EN")
            tDatos.Add("SERIAL_NUMBER", sPrefijoSucursal)

            Try
                vx820.updateMasterKey(tDatos)
            Catch ex As Exception
                sError &= "E0022 Falla al cargar la llave en el pinpad:  " & ex.Message & " / "

            End Try

        End If

        Try
            vx820.releaseDevice()
        Catch ex As Exception
            sError &= "E0023 Error al liberar dispositivo:  " & ex.Message & " / "
        End Try

    End Sub

    ''' <summary>
    ''' File.Create truncates an existing file, and the stream is closed at once so the later
    ''' WriteAllText calls can open the path.
    ''' </summary>
    Public Function CreaArchivo(ByVal sRutaArchivo As String, ByRef sError As String) As Boolean

        Try
            Dim fs As FileStream = File.Create(sRutaArchivo)
            fs.Close()
        Catch ex As Exception
            sError &= "E0040 Error al crear el archivo de salida " & sRutaArchivo & " . " & ex.Message & " / "
            Return False
        End Try

        Return True
    End Function

    Public Function ExtraeParametros(ByVal sRutaEntrada As String, ByRef sPPType As String, ByRef tConexion As Hashtable, _
                                     ByRef tComando As Hashtable, ByRef sError As String) As Boolean

        Dim sFilecontent As String = ""
        Dim aFileLines() As String
        Dim aValor() As String

        Try
            sFilecontent = My.Computer.FileSystem.ReadAllText(sRutaEntrada)
        Catch ex As Exception
            sError &= "E0031 No se puede leer archivo de entrada: " & sRutaEntrada & " . " & ex.Message & " / "
            Return False
        End Try

        ' Splits on the platform newline, which is CRLF on Windows; a file with bare LF endings is
        ' not broken into separate entries.
        aFileLines = Split(sFilecontent, Environment.NewLine)

        For Each sLinea As String In aFileLines
            If (Not String.IsNullOrWhiteSpace(sLinea)) Then
                ' The key is matched without regard to case, but the value keeps its case. Lines
                ' with unknown keys are ignored, and a repeated PINPAD_TYPE overwrites the earlier
                ' value.
                aValor = Split(sLinea.Trim, "|")

                If (aValor(0).ToUpper.Equals("PINPAD_TYPE")) Then
                    sPPType = aValor(1)
                ElseIf (aValor(0).ToUpper.Equals("PORT")) Then
                    tConexion.Add("PORT", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("BAUD_RATE")) Then
                    tConexion.Add("BAUD_RATE", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("PARITY")) Then
                    tConexion.Add("PARITY", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("DATA_BITS")) Then
                    tConexion.Add("DATA_BITS", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("STOP_BITS")) Then
                    tConexion.Add("STOP_BITS", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("USER")) Then
                    tComando.Add("USER", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("PASSWORD")) Then
                    tComando.Add("PASSWORD", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("MERCHANT_ID")) Then
                    tComando.Add("MERCHANT_ID", aValor(1))
                ElseIf (aValor(0).ToUpper.Equals("BANORTE_URL")) Then
                    tComando.Add("BANORTE_URL", aValor(1))
                End If

            End If
        Next

        ' Returns True once the file has been read, whichever keys were found; missing entries
        ' only show up later, such as an empty pinpad type giving E0001.
        Return True

    End Function

    ''' <summary>
    ''' Replaces the text box contents rather than appending, so only the latest status stays
    ''' visible.
    ''' </summary>
    Public Sub MensajeEstatus(ByVal sMensaje As String)

        TextBox1.Text = sMensaje
        ' Lets the text box repaint, because the message loop is blocked while the work runs.
        Application.DoEvents()

    End Sub

End Class
