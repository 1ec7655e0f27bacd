''' <summary>
''' Retrieves mail from a POP3 server over a TCP connection, optionally wrapped in TLS. The
''' properties hold the server, port, TLS flag and credentials, and ObrirConnexio must succeed
''' first: every other public operation returns at once while the session is not open. Commands go
''' out through EnviaDadesServidor, and replies come back through RebreDadesServidor, which reads
''' until the end condition of the given protocol phase. QuantsMissatgesHiHa must run before
''' deleting or downloading, because it sets the message count those calls check against. An -ERR
''' reply to PASS, STAT or DELE closes the whole session through Neteja.
''' </summary>
Public Class clsRebreCorreuNet

#Region "Public Properties"
    Public Property ServidorPOP() As String
        Get
            Return ServidorPOPIntern
        End Get
        Set(ByVal value As String)
            ServidorPOPIntern = value
        End Set
    End Property
    Private ServidorPOPIntern As String = ""

    Public Property PortPOP() As Integer
        Get
            Return PortPOPIntern
        End Get
        Set(ByVal value As Integer)
            PortPOPIntern = value
        End Set
    End Property
    ''' <summary>
    ''' With TLS on, the default port 110 starts a plain connection and upgrades it with STLS; any
    ''' other port starts TLS at once.
    ''' </summary>
    Private PortPOPIntern As Integer = 110

    Public Property FerServirSSL() As Boolean
        Get
            Return FerServirSSLIntern
        End Get
        Set(ByVal value As Boolean)
            FerServirSSLIntern = value
        End Set
    End Property
    Private FerServirSSLIntern As Boolean = False

    Public Property UsuariPOP() As String
        Get
            Return UsuariPOPIntern
        End Get
        Set(ByVal value As String)
            UsuariPOPIntern = value
        End Set
    End Property
    Private UsuariPOPIntern As String = ""

    Public Property ContrassenyaPOP() As String
        Get
            Return ContrassenyaPOPIntern
        End Get
        Set(ByVal value As String)
            ContrassenyaPOPIntern = value
        End Set
    End Property
    Private ContrassenyaPOPIntern As String = ""
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Checks the settings, connects, then authenticates with USER and PASS, returning True only
    ''' when the server accepts the password. The user name is sent trimmed and the password exactly
    ''' as set.
    ''' </summary>
    Public Function ObrirConnexio() As Boolean

        ' Blank settings fail before any socket is opened.
        If ServidorPOPIntern.Trim = "" Or UsuariPOPIntern.Trim = "" Or ContrassenyaPOPIntern.Trim = "" Then
            Return False
        End If

        Try

            Servidor = New System.Net.Sockets.TcpClient(ServidorPOPIntern.Trim, PortPOPIntern)
            CanalObert = Servidor.GetStream
            Dim Resposta As String

            If FerServirSSLIntern Then
                ' The SslStream wraps the same network stream as CanalObert, so both share one
                ' connection.
                CanalSegur = New System.Net.Security.SslStream(Servidor.GetStream)
                If PortPOPIntern = 110 Then 'Si és el port per defecte, fem serVir STARTTLS
                    ' Here the greeting is read on its own, since phase 2 stops at its first CRLF,
                    ' so STLS is sent only after it.
                    Resposta = RebreDadesServidor(CanalObert, 2)
                    If Resposta.Substring(0, 4) = "-ERR" Then
                        Neteja()
                        Return False
                    End If

                    EnviaDadesServidor(CanalObert, "STLS" & vbCrLf)
                    Resposta = RebreDadesServidor(CanalObert, 2)
                    If Resposta.Substring(0, 4) = "-ERR" Then
                        Neteja()
                        Return False
                    End If

                    ' The TLS handshake starts only after the server has accepted STLS. From then
                    ' on, CanalCom carries every command encrypted.
                    CanalSegur.AuthenticateAsClient(ServidorPOPIntern)
                    CanalCom = CanalSegur

                    EnviaDadesServidor(CanalCom, "USER " & UsuariPOPIntern.Trim & vbCrLf)
                    Resposta = RebreDadesServidor(CanalCom, 2)
                    If Resposta.Substring(0, 4) = "-ERR" Then
                        Neteja()
                        Return False
                    End If

                Else 'Si no, connexió asegurada des de l'inici
                    CanalSegur.AuthenticateAsClient(ServidorPOPIntern)
                    CanalCom = CanalSegur

                    EnviaDadesServidor(CanalCom, "USER " & UsuariPOPIntern.Trim & vbCrLf)
                    ' The greeting was not read before USER, so phase 1 waits for two lines, the
                    ' greeting and the USER reply. Only the first four characters, those of the
                    ' greeting, are checked.
                    Resposta = RebreDadesServidor(CanalCom, 1)
                    If Resposta.Substring(0, 4) = "-ERR" Then
                        Neteja()
                        Return False
                    End If

                End If


            Else
                CanalCom = CanalObert

                EnviaDadesServidor(CanalCom, "USER " & UsuariPOPIntern.Trim & vbCrLf)
                Resposta = RebreDadesServidor(CanalCom, 1)
                If Resposta.Substring(0, 4) = "-ERR" Then
                    Neteja()
                    Return False
                End If

            End If

        Catch ex As Exception
            ' Any connect or handshake exception closes what was opened, shows a message box and
            ' returns False. The session is not marked open.
            Neteja()
            MsgBox(ex.Message)
            Return False
        End Try

        EnviaDadesServidor(CanalCom, "PASS " & ContrassenyaPOPIntern & vbCrLf)
        Dim RespostaContrassenyaPOP As String = RebreDadesServidor(CanalCom, 2)

        If RespostaContrassenyaPOP.Substring(0, 4) = "-ERR" Then
            Neteja()
            Return False
        End If

        ConnexioOberta = True
        Return True
    End Function

    ''' <summary>
    ''' Sends QUIT only on an open session and does not wait for its reply; Neteja then closes the
    ''' streams in either case.
    ''' </summary>
    Public Sub TancarConnexio()

        If ConnexioOberta Then
            EnviaDadesServidor(CanalCom, "QUIT" & vbCrLf)
        End If

        Neteja()

    End Sub

    ''' <summary>
    ''' Returns the count from the STAT reply and keeps it in NumMissatges as the bound for delete
    ''' and download. Returns 0 when the session is closed, or on -ERR, which also ends the session.
    ''' </summary>
    Public Function QuantsMissatgesHiHa() As Integer
        If Not ConnexioOberta Then
            Return 0
        End If

        EnviaDadesServidor(CanalCom, "STAT" & vbCrLf)
        Dim resposta As String = RebreDadesServidor(CanalCom, 2)
        If resposta.Substring(0, 4) = "-ERR" Then
            Neteja()
            Return 0
        End If

        ' The count runs from the fifth character to the next space. For "+OK 3 1200" the space is
        ' at position 6, so Mid takes 1 character, "3".
        NumMissatges = CInt(Mid$(resposta, 5, InStr(5, resposta, " ") - 5))
        Return NumMissatges

    End Function

    ''' <summary>
    ''' Marks one message for deletion. A NumMis above the last STAT count is refused without
    ''' contacting the server; with no STAT call the count is 0, so every positive number is
    ''' refused.
    ''' </summary>
    Public Function EliminarUnMissatge(ByVal NumMis As Integer) As Boolean
        If Not ConnexioOberta Then
            Return False
        End If
        If NumMis > NumMissatges Then
            Return False
        End If

        EnviaDadesServidor(CanalCom, "DELE " & NumMis & vbCrLf)

        Dim resposta As String = RebreDadesServidor(CanalCom, 2)
        If resposta.Substring(0, 4) = "-ERR" Then
            Neteja()
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Sends RETR and gathers the reply until the terminating "." line. Returns the message text
    ''' without the status line and terminator, or "" on refusal or failure.
    ''' </summary>
    Public Function BaixarUnMissatge(ByVal NumMis As Integer) As String
        If Not ConnexioOberta Then
            Return ""
        End If
        If NumMis > NumMissatges Then
            Return ""
        End If

        EnviaDadesServidor(CanalCom, "RETR " & NumMis & vbCrLf)

        Dim bTerminat As Boolean
        bTerminat = False

        Dim Resposta As String
        Dim RespostaParcial As String = ""
        Dim bProblemes As Boolean = False

        Do
            Resposta = RebreDadesServidor(CanalCom, 3)
            ' An -ERR reply (no such message, or a failed read) or a closed connection brings no
            ' end marker: there is no message to return.
            If Resposta = "" Or Left(Resposta, 4) = "-ERR" Then Return ""

            ' Err 14 is the runtime's out-of-string-space error. After it, only the latest chunk
            ' is kept, and the result is dropped once the terminator arrives. Resume Next stays in
            ' force for the rest of the procedure.
            On Error Resume Next
            RespostaParcial &= Resposta
            If Err.Number = 14 Or bProblemes Then
                RespostaParcial = Resposta
                bProblemes = True
            End If

            If InStr(1, RespostaParcial, vbCrLf & "." & vbCrLf) > 0 Then
                If bProblemes Then
                    RespostaParcial = ""
                Else
                    ' A line that begins with "." travels with one more "." in front of it.
                    RespostaParcial = RespostaParcial.Replace(vbCrLf & "..", vbCrLf & ".")
                    ' For "+OK 20 octets CRLF Subject: x CRLF CRLF body CRLF . CRLF", this drops
                    ' the status line, and the next line drops the three characters ". CRLF",
                    ' leaving the message ending in "body CRLF".
                    RespostaParcial = Mid(RespostaParcial, InStr(1, RespostaParcial, vbCrLf) + 2)
                    RespostaParcial = Left(RespostaParcial, Len(RespostaParcial) - 3)
                End If
                bTerminat = True
            End If
        Loop Until bTerminat = True

        Return RespostaParcial

    End Function
#End Region

#Region "Internal Variables"
    Private Servidor As System.Net.Sockets.TcpClient
    Private CanalSegur As System.Net.Security.SslStream
    Private CanalObert As IO.Stream
    ''' <summary>
    ''' The stream all commands use once connected: CanalObert for plain sessions, CanalSegur once
    ''' TLS is up.
    ''' </summary>
    Private CanalCom As IO.Stream
    Private ConnexioOberta As Boolean = False
    ''' <summary>
    ''' Set only by QuantsMissatgesHiHa; it bounds the numbers sent with DELE and RETR.
    ''' </summary>
    Private NumMissatges As Integer
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Closes the TLS stream when TLS is on, then the network stream and the client. It marks the
    ''' session closed, so every public operation returns early afterwards.
    ''' </summary>
    Private Sub Neteja()
        ' Nothing was opened when ObrirConnexio returned before connecting.
        If Servidor Is Nothing Then Return
        If FerServirSSLIntern Then
            CanalSegur.Close()
            CanalSegur.Dispose()
        End If

        CanalObert.Close()
        CanalObert.Dispose()

        Servidor.Close()

        ConnexioOberta = False
    End Sub

    Private Sub EnviaDadesServidor(ByVal Canal As IO.Stream, ByVal Dades As String)

        ' Encoding.ASCII turns any non-ASCII character into "?", so such characters in a user name
        ' or password are not sent as typed.
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Dades)
        Canal.Write(bytes, 0, bytes.Length)

    End Sub

    ''' <summary>
    ''' Reads chunks of up to 2049 bytes (the array's upper bound is 2048) until the phase's end
    ''' condition holds or Read returns 0. Returns all the text decoded as UTF-8.
    ''' </summary>
    Private Function RebreDadesServidor(ByVal Canal As IO.Stream, ByVal FaseProtocol As Integer) As String


        Dim bytes(2048) As Byte
        Dim Sb As New System.Text.StringBuilder
        Dim Num As Integer = -1
        ' One decoder for the whole reply, so a character split across two reads is kept.
        Dim decoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder

        Do

            Try
                ' Each read waits at most 60 seconds. A timeout or other read exception replaces
                ' what was gathered with "-ERR", so callers treat it as a server refusal.
                Canal.ReadTimeout = 60000
                Num = Canal.Read(bytes, 0, bytes.Length)
            Catch ex As Exception
                Sb.Remove(0, Sb.Length)
                Sb.Append("-ERR")
                Exit Do
            End Try

            Dim Caracters(decoder.GetCharCount(bytes, 0, Num) - 1) As Char
            decoder.GetChars(bytes, 0, Num, Caracters, 0)
            Sb.Append(Caracters)

            Select Case FaseProtocol
                Case 1
                    'Esperem dues línies rebudes (la salutació i la resposta a USER)
                    If (Sb.ToString.IndexOf(vbCrLf) <> -1) And Not (Sb.ToString.IndexOf(vbCrLf) = Sb.ToString.LastIndexOf(vbCrLf)) Then
                        Exit Do
                    End If
                Case 2
                    'En les fases bàsiques, esperem acabar una línia quan rebem CRLF
                    If Sb.ToString.IndexOf(vbCrLf) <> -1 Then
                        Exit Do
                    End If
                Case 3
                    'En la fase de descàrrega d'un missatge, esperem acabar una línia quan rebem LF.CRLF
                    ' (o la línia sencera d'un -ERR, que no porta missatge)
                    If (Sb.ToString.IndexOf(vbLf & "." & vbCrLf) <> -1) OrElse (Sb.Length >= 4 AndAlso Sb.ToString(0, 4) = "-ERR" AndAlso Sb.ToString.IndexOf(vbCrLf) <> -1) Then
                        Exit Do
                    End If
            End Select
        Loop Until Num = 0

        Return Sb.ToString
    End Function
#End Region

End Class
