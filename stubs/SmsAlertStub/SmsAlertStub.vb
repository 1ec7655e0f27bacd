' Stand-in for the SMS provider's SOAP web service, which can't be had here. It is not the
' provider's code: it is written from what Reference.vb sends and reads. It listens on
' 127.0.0.1:PORT for the one account it is started with, keeps every accepted message in memory
' under a new id, and answers statusSMS from what it keeps. Clients reach it as an HTTP proxy.
'
'   mono SmsAlertStub.exe PORT USER PASSWORD
'
' Answers (the <response> element): an accepted sendSMS gives the new id alone; statusSMS of a
' kept message gives "SENT"; the refusals are "ERROR: wrong user or password",
' "ERROR: no destination", "ERROR: no text", "ERROR: unknown message", "ERROR: unknown number"
' and "ERROR: unknown operation".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Module SmsAlertStub

    Private Const EspaiNoms As String = "http://smsalert.leadermobile.es/webservice/4/"
    Private Usuari As String
    Private HashContrassenya As String
    ' id del missatge -> destinatari
    Private ReadOnly Missatges As New Dictionary(Of String, String)
    Private UltimId As Integer = 0

    Sub Main(ByVal args() As String)
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: mono SmsAlertStub.exe PORT USER PASSWORD")
            Environment.Exit(2)
        End If
        Usuari = args(1)
        HashContrassenya = BitConverter.ToString(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(args(2)))).Replace("-", "")
        Dim Escolta As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Escolta.Start()
        Console.WriteLine("SMS stand-in listening on 127.0.0.1:" & args(0))
        Do
            Using Client As TcpClient = Escolta.AcceptTcpClient()
                Try
                    Atendre(Client.GetStream())
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ' Llegeix una petició HTTP, la respon i tanca la connexió
    Private Sub Atendre(ByVal Canal As NetworkStream)
        Dim Rebut As New MemoryStream
        Dim Buffer(4095) As Byte
        Dim FiCapcalera As Integer = -1
        Do While FiCapcalera < 0
            Dim Num As Integer = Canal.Read(Buffer, 0, Buffer.Length)
            If Num = 0 Then Return
            Rebut.Write(Buffer, 0, Num)
            FiCapcalera = Encoding.ASCII.GetString(Rebut.ToArray()).IndexOf(vbCrLf & vbCrLf)
        Loop
        Dim Capcalera As String = Encoding.ASCII.GetString(Rebut.ToArray(), 0, FiCapcalera)
        Dim Llargada As Integer = CInt(Valor(Capcalera, "Content-Length", "0"))
        Dim Accio As String = Valor(Capcalera, "SOAPAction", "").Trim(""""c)
        If Valor(Capcalera, "Expect", "").ToLower() = "100-continue" Then
            Escriu(Canal, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        End If
        Do While Rebut.Length < FiCapcalera + 4 + Llargada
            Dim Num As Integer = Canal.Read(Buffer, 0, Buffer.Length)
            If Num = 0 Then Return
            Rebut.Write(Buffer, 0, Num)
        Loop
        Dim Peticio As New XmlDocument
        Peticio.LoadXml(Encoding.UTF8.GetString(Rebut.ToArray(), FiCapcalera + 4, Llargada))

        Dim Resposta As String = Respon(Accio.Substring(Accio.LastIndexOf("/"c) + 1), Peticio)
        Dim Sobre As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<response xmlns=""" & EspaiNoms & """>" & SecurityElement.Escape(Resposta) & "</response>" &
            "</soap:Body></soap:Envelope>"
        Dim Cos() As Byte = Encoding.UTF8.GetBytes(Sobre)
        Escriu(Canal, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
               "Content-Length: " & Cos.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        Canal.Write(Cos, 0, Cos.Length)
    End Sub

    ' Fa la feina de sendSMS i statusSMS
    Private Function Respon(ByVal Operacio As String, ByVal Peticio As XmlDocument) As String
        If Camp(Peticio, "id") <> Usuari Or
           Not String.Equals(Camp(Peticio, "psw"), HashContrassenya, StringComparison.OrdinalIgnoreCase) Then
            Return "ERROR: wrong user or password"
        End If
        Dim Desti As String = Camp(Peticio, "to").Trim()
        Select Case Operacio
            Case "sendSMS"
                If Desti = "" Then Return "ERROR: no destination"
                If Camp(Peticio, "text") = "" Then Return "ERROR: no text"
                UltimId += 1
                Missatges(UltimId.ToString()) = Desti
                Return UltimId.ToString()
            Case "statusSMS"
                Dim Guardat As String = Nothing
                If Not Missatges.TryGetValue(Camp(Peticio, "msgID").Trim(), Guardat) Then Return "ERROR: unknown message"
                If Guardat <> Desti Then Return "ERROR: unknown number"
                Return "SENT"
            Case Else
                Return "ERROR: unknown operation"
        End Select
    End Function

    Private Function Camp(ByVal Peticio As XmlDocument, ByVal Nom As String) As String
        Dim Nodes As XmlNodeList = Peticio.GetElementsByTagName(Nom, EspaiNoms)
        If Nodes.Count = 0 Then Return ""
        Return Nodes(0).InnerText
    End Function

    Private Function Valor(ByVal Capcalera As String, ByVal Nom As String, ByVal PerDefecte As String) As String
        For Each Linia As String In Capcalera.Split({vbCrLf}, StringSplitOptions.None)
            If Linia.StartsWith(Nom & ":", StringComparison.OrdinalIgnoreCase) Then
                Return Linia.Substring(Nom.Length + 1).Trim()
            End If
        Next
        Return PerDefecte
    End Function

    Private Sub Escriu(ByVal Canal As NetworkStream, ByVal Texte As String)
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Texte)
        Canal.Write(Bytes, 0, Bytes.Length)
    End Sub

End Module
