' STAND-IN for the Banorte.PinPad library, which drives a pinpad on a serial port and the bank's key
' service; neither can be had here. A text file stands in for the pinpad on a port: PORT names it,
' absolute or relative to the working directory, and its first line is the pinpad's serial number.
' A loaded key is only recorded in that file; no server is called and no key is made up.
' The namespace Banorte.PinPad is this project's root namespace.

Public Class Vx810Segura

    Private sPinpad As String

    Public Sub New(ByVal language As String)
    End Sub

    Public Sub prepareDevice(ByVal tConexion As Hashtable)
        Dim sPuerto As String = CStr(tConexion("PORT"))
        If String.IsNullOrEmpty(sPuerto) OrElse Not File.Exists(sPuerto) Then
            Throw New IOException("No pinpad answers on port '" & sPuerto & "'.")
        End If
        sPinpad = sPuerto
    End Sub

    Public Sub getInformation(ByVal tInformation As Hashtable)
        Dim aLineas() As String = File.ReadAllLines(sPinpad)
        If aLineas.Length = 0 Then Throw New IOException("The pinpad gave no serial number.")
        tInformation("SERIAL_NUMBER") = aLineas(0).Trim
    End Sub

    Public Sub updateMasterKey(ByVal tDatos As Hashtable)
        For Each sLlave As String In {"USER", "PASSWORD", "MERCHANT_ID", "BANORTE_URL", "CONTROL_NUMBER"}
            If String.IsNullOrEmpty(CStr(tDatos(sLlave))) Then
                Throw New InvalidOperationException("The bank refused the master key: " & sLlave & " is missing.")
            End If
        Next
        Dim sRegistro As String = "KEY|" & CStr(tDatos("CONTROL_NUMBER")) & "|" & CStr(tDatos("MERCHANT_ID")) & Environment.NewLine
        If Not File.ReadAllText(sPinpad).EndsWith(vbLf) Then sRegistro = Environment.NewLine & sRegistro
        File.AppendAllText(sPinpad, sRegistro)
    End Sub

    Public Sub releaseDevice()
        sPinpad = Nothing
    End Sub

End Class

Public Class Vx820Segura
    Inherits Vx810Segura

    Public Sub New(ByVal language As String)
        MyBase.New(language)
    End Sub

End Class
