Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

' The mail tests share one mailbox, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The local mail setup of servers/mail-setup.sh, and what the mail tests read back from it.
Friend Module Bustia

    Public Const Usuari As String = "prova@localhost.localdomain"
    Public Const Contrassenya As String = "prova123"
    Public Const Remitent As String = "remitent@localhost.localdomain"
    Private Const Maildir As String = "/var/mail/vhosts/localhost.localdomain/prova"

    ' prova+Etiqueta@localhost.localdomain lands in the test user's mailbox too.
    Public Function Adreca(ByVal Etiqueta As String) As String
        Return "prova+" & Etiqueta & "@localhost.localdomain"
    End Function

    Public Function NovaMarca() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ' Waits (10 s at most) until Quants delivered messages hold Marca and returns them with the
    ' CRLF line ends they travelled with (the Maildir keeps LF); with Esborra they are taken out
    ' of the mailbox.
    Public Function EsperaMissatges(ByVal Marca As String, ByVal Quants As Integer, Optional ByVal Esborra As Boolean = True) As List(Of String)
        Dim Limit As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Dim Trobats = (From Carpeta In {"new", "cur"}
                           Where Directory.Exists(Path.Combine(Maildir, Carpeta))
                           From Arxiu In Directory.GetFiles(Path.Combine(Maildir, Carpeta))
                           Let Text = File.ReadAllText(Arxiu, Encoding.GetEncoding(28591))
                           Where Text.Contains(Marca)
                           Select Arxiu, Text).ToList()
            If Trobats.Count >= Quants OrElse DateTime.Now > Limit Then
                If Esborra Then Trobats.ForEach(Sub(t) File.Delete(t.Arxiu))
                Return Trobats.Select(Function(t) t.Text.Replace(vbLf, vbCrLf)).ToList()
            End If
            Thread.Sleep(100)
        Loop
    End Function

    ' Decodes the encoded words of the headers (RFC 2047) and the quoted-printable body, which
    ' the code writes in Windows-1252.
    Public Function Descodifica(ByVal Missatge As String) As String
        Missatge = Regex.Replace(Missatge, "=\?([^?]+)\?([QqBb])\?([^?]*)\?=",
            Function(m)
                Dim Codificacio As Encoding = Encoding.GetEncoding(m.Groups(1).Value)
                If m.Groups(2).Value.ToUpper() = "B" Then Return Codificacio.GetString(Convert.FromBase64String(m.Groups(3).Value))
                Return DescodificaQP(m.Groups(3).Value.Replace("_"c, " "c), Codificacio)
            End Function)
        Return DescodificaQP(Missatge.Replace("=" & vbCrLf, ""), Encoding.GetEncoding(1252))
    End Function

    Private Function DescodificaQP(ByVal Texte As String, ByVal Codificacio As Encoding) As String
        Return Regex.Replace(Texte, "(=[0-9A-F]{2})+",
            Function(m) Codificacio.GetString(m.Value.Split({"="c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()))
    End Function

End Module
