''' <summary>
''' COM-visible entry point. Registered COM clients bind to these three GUIDs, so changing them
''' breaks existing callers.
''' </summary>
<ComClass(EnviarCorreu.ClassId, EnviarCorreu.InterfaceId, EnviarCorreu.EventsId)> _
Public Class EnviarCorreu

#Region "COM GUIDs"
    ''' <summary>
    ''' Exposes mail sending and POP3 receiving to COM clients as flat calls that take only strings,
    ''' integers and booleans. Sending keeps no state: each EnviaUnCorreu call builds its own
    ''' clsEnviarCorreuNet, copies every argument onto it and returns whatever its Enviar yields.
    ''' Receiving keeps state in the Recepcio field: RecepcioObrirConnexio creates and opens the
    ''' receiver, the count, download and delete calls forward to it, and RecepcioTancarConnexio
    ''' closes it. Callers are expected to open, then query or fetch, then close.
    ''' </summary>
    Public Const ClassId As String = "5a6903ba-0f56-48d9-b337-20d1cc7fda90"
    Public Const InterfaceId As String = "0bf36050-cbb8-4fbb-815d-d5fc76788ad8"
    Public Const EventsId As String = "33a20dee-dcf3-42e3-b8f6-62b8560a522d"
#End Region

#Region "Mètodes a disposició per SMTP"
    ''' <summary>
    ''' Only copies the arguments onto a new sender. The result of Enviar is returned unchanged.
    ''' </summary>
    Public Function EnviaUnCorreu(ByVal AdrecaRemitent As String, ByVal NomRemitent As String, ByVal AdrecesDestinataris As String, ByVal NomsDestinataris As String, _
                                  ByVal AdrecesCC As String, ByVal NomsCC As String, ByVal AdrecesBCC As String, ByVal EnHTML As Boolean, ByVal Assumpte As String, _
                                  ByVal Cos As String, ByVal Annexes As String, ByVal AutentificarSMTP As Boolean, _
                                  ByVal ServidorSMTP As String, ByVal PortSMTP As Integer, ByVal UsuariSMTP As String, ByVal ContrassenyaSMTP As String, _
                                  ByVal UtilitzarSSL As Boolean) As String

        ' A fresh sender per call means no recipients, attachments or SMTP settings carry over
        ' from an earlier send.
        Dim Missatge As New clsEnviarCorreuNet

        Missatge.AdrecaDe = AdrecaRemitent
        Missatge.NomDe = NomRemitent
        Missatge.AdrecaDestiTo = AdrecesDestinataris
        Missatge.NomDestiTo = NomsDestinataris
        Missatge.AdrecaDestiCC = AdrecesCC
        Missatge.NomDestiCC = NomsCC
        Missatge.AdrecaDestiBcc = AdrecesBCC
        Missatge.EnHTML = EnHTML
        Missatge.Assumpte = Assumpte
        Missatge.Texte = Cos
        Missatge.Annexes = Annexes

        Missatge.AutentificacioSMTP = AutentificarSMTP
        Missatge.ServidorSMTP = ServidorSMTP
        ' The port is forwarded as given, with no range check at this layer.
        Missatge.PortSMTP = PortSMTP
        Missatge.UsuariSMTP = UsuariSMTP
        Missatge.ContrassenyaSMTP = ContrassenyaSMTP
        Missatge.FerServirSSL = UtilitzarSSL

        Return Missatge.Enviar()

    End Function

#End Region

#Region "Mètodes a disposició per POP3"
    Public Function RecepcioObrirConnexio(ByVal ServidorPOP As String, ByVal PortPOP As Integer, ByVal UsuariPOP As String, ByVal ContrassenyaPOP As String, ByVal UtilitzarTLS As Boolean) As Boolean

        ' Each call replaces the previous receiver without closing it, so call
        ' RecepcioTancarConnexio first.
        Recepcio = New clsRebreCorreuNet
        Recepcio.ServidorPOP = ServidorPOP
        Recepcio.PortPOP = PortPOP
        Recepcio.UsuariPOP = UsuariPOP
        Recepcio.ContrassenyaPOP = ContrassenyaPOP
        ' The COM argument is named for TLS but lands in the receiver's FerServirSSL property.
        Recepcio.FerServirSSL = UtilitzarTLS

        ' Recepcio stays assigned even when opening returns False, so later receive calls reach
        ' that receiver instead of returning the defaults.
        Return Recepcio.ObrirConnexio
    End Function

    Public Sub RecepcioTancarConnexio()
        ' Before any open call, the receive methods return 0, False or "" instead of failing.
        If Not Recepcio Is Nothing Then
            ' Recepcio is not set back to Nothing here, so calls made after closing still forward
            ' to the closed receiver.
            Recepcio.TancarConnexio()
        End If
    End Sub

    Public Function RecepcioQuantsMissatgesHiHa() As Integer
        If Recepcio Is Nothing Then
            Return 0
        Else
            Return Recepcio.QuantsMissatgesHiHa()
        End If
    End Function

    Public Function RecepcioEliminarUnMissatge(ByVal NumMis As Integer) As Boolean
        If Recepcio Is Nothing Then
            Return False
        Else
            ' NumMis is passed through unchecked; its valid range and numbering are decided by the
            ' receiver.
            Return Recepcio.EliminarUnMissatge(NumMis)
        End If
    End Function

    Public Function RecepcioBaixarUnMissatge(ByVal NumMis As Integer) As String
        If Recepcio Is Nothing Then
            Return ""
        Else
            Return Recepcio.BaixarUnMissatge(NumMis)
        End If
    End Function

#End Region

#Region "Variables internes"
    ''' <summary>
    ''' One POP3 session per EnviarCorreu instance.
    ''' </summary>
    Private Recepcio As clsRebreCorreuNet = Nothing
#End Region

End Class
