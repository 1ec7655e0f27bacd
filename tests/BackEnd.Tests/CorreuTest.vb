Imports System.IO
Imports System.Linq
Imports System.Text

' Jobs 3 to 8 against the local Postfix and Dovecot that servers/mail-setup.sh starts.
Public Class CorreuTest

    <Fact>
    Public Sub EnviaUnCorreuAmbCopiesOcultaIAnnex()
        Dim Marca As String = NovaMarca()
        ' The attachment's file name and content carry the marker, so the checks below can only
        ' match this run's message.
        Dim Annex As String = Path.Combine(Path.GetTempPath(), "annex_" & Marca & ".txt")
        File.WriteAllText(Annex, "Contingut de l'annex " & Marca)
        Dim Correu As New ClientCorreu.EnviarCorreu

        ' Addresses and display names are ;-separated lists paired by position, as the To header
        ' asserted below shows; subject and body hold accents to exercise the encoding.
        Assert.Equal("OK", Correu.EnviaUnCorreu(Remitent, "Remitent", Adreca("a") & ";" & Adreca("b"), "Anna Puig;Bernat Solà",
                                                Adreca("c"), "Carles", Adreca("ocult"), False, "Càrrec " & Marca,
                                                "Cos amb accents: àèéíòóú ç·l", Annex, False, "localhost", 25, "", "", False))

        ' One copy a recipient; the hidden one arrives too, though no header but the delivery's names it.
        Dim Copies As List(Of String) = EsperaMissatges(Marca, 4)
        ' Four copies: a, b, c and the hidden one, all landing in the test user's mailbox through
        ' the plus addresses.
        Assert.Equal(4, Copies.Count)
        Assert.Contains(Copies, Function(c) c.Contains("Delivered-To: " & Adreca("ocult")))
        ' The copy delivered to a is decoded, since headers and body travel encoded.
        Dim Text As String = Descodifica(Copies.First(Function(c) c.Contains("Delivered-To: " & Adreca("a"))))
        ' Headers end at the first blank line; splitting them into lines lets Assert.Contains
        ' match whole header lines.
        Dim Capcaleres() As String = Text.Substring(0, Text.IndexOf(vbCrLf & vbCrLf)).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Contains("To: ""Anna Puig"" <" & Adreca("a") & ">, ""Bernat Solà"" <" & Adreca("b") & ">", Capcaleres)
        Assert.Contains("Cc: ""Carles"" <" & Adreca("c") & ">", Capcaleres)
        Assert.Contains("Subject: Càrrec " & Marca, Capcaleres)
        Assert.DoesNotContain(Capcaleres, Function(l) l.Contains("ocult"))
        Assert.Contains("Cos amb accents: àèéíòóú ç·l", Text)
        Assert.Contains("filename=annex_" & Marca & ".txt", Text)
        ' The attachment is checked by its Base64 form, as Descodifica leaves it encoded.
        Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("Contingut de l'annex " & Marca)), Text)

        ' An attachment that is not there gives an error, not an exception.
        Assert.StartsWith("ER: ", Correu.EnviaUnCorreu(Remitent, "", Usuari, "", "", "", "", False, "Sense annex " & Marca,
                                                       "Cos", Annex & ".no", False, "localhost", 25, "", "", False))
    End Sub

    <Fact>
    Public Sub EnviaEnHTMLAmbAutentificacioISSL()
        Dim Marca As String = NovaMarca()
        Dim Correu As New ClientCorreu.EnviarCorreu

        Assert.Equal("OK", Correu.EnviaUnCorreu(Remitent, "", Usuari, "", "", "", "", True, "SSL " & Marca,
                                                "<p>Hola <b>món</b></p>", "", True, "localhost", 25, Usuari, Contrassenya, True))
        ' Single fails unless exactly one delivered message holds the marker.
        Dim Rebut As String = EsperaMissatges(Marca, 1).Single()
        ' Postfix marks a mail taken over TLS and after AUTH as ESMTPSA.
        Assert.Contains("with ESMTPSA", Rebut)
        Assert.Contains("<p>Hola <b>món</b></p>", Descodifica(Rebut))

        ' A wrong password gives an ER: result and delivers nothing, so the later wait on the same
        ' marker finds only the next mail; the first one was already taken out by EsperaMissatges.
        Assert.StartsWith("ER: ", Correu.EnviaUnCorreu(Remitent, "", Usuari, "", "", "", "", True, "SSL " & Marca,
                                                       "<p>Hola</p>", "", True, "localhost", 25, Usuari, "dolenta", True))

        ' SSL without AUTH goes over TLS too: Postfix marks it ESMTPS.
        Assert.Equal("OK", Correu.EnviaUnCorreu(Remitent, "", Usuari, "", "", "", "", False, "SSL sense AUTH " & Marca,
                                                "Hola", "", False, "localhost", 25, "", "", True))
        ' The trailing space keeps ESMTPSA from matching.
        Assert.Contains("with ESMTPS ", EsperaMissatges(Marca, 1).Single())
    End Sub

    <Fact>
    Public Sub EnviaUnHTMLDArxiuAmbLesImatgesLocals()
        Dim Marca As String = NovaMarca()
        Dim Carpeta As String = Path.Combine(Path.GetTempPath(), "html_" & Marca)
        Directory.CreateDirectory(Path.Combine(Carpeta, "imatges"))
        ' Only the reference to the image is checked, so a few bytes are enough for its content.
        File.WriteAllBytes(Path.Combine(Carpeta, "imatges", "logo.png"), {137, 80, 78, 71})
        ' The page is written in Windows-1252, the encoding Descodifica reads the body back with.
        File.WriteAllText(Path.Combine(Carpeta, "pagina.html"),
                          "<html><body><p>Pàgina " & Marca & "</p><img src=""imatges/logo.png""></body></html>", Encoding.GetEncoding(1252))
        Dim Missatge As New ClientCorreu.clsEnviarCorreuNet

        ' The code takes the folder up to the last "\", as on Windows; MONO_IOMAP=all maps it here.
        Missatge.LlegeixTexteHTMLDeArxiu(Path.Combine(Carpeta, "pagina.html").Replace("/"c, "\"c))
        Missatge.AdrecaDe = Remitent
        Missatge.AdrecaDestiTo = Usuari
        Missatge.Assumpte = "HTML " & Marca
        Missatge.ServidorSMTP = "localhost"
        Assert.Equal("OK", Missatge.Enviar())

        Dim Rebut As String = Descodifica(EsperaMissatges(Marca, 1).Single())
        ' The local image src is rewritten to a cid: reference named after the file.
        Assert.Contains("<p>Pàgina " & Marca & "</p><img src=""cid:logo.png"">", Rebut)
        ' With no reply address set, Reply-To takes the sender's address as both name and address.
        Assert.Contains("Reply-To: """ & Remitent & """ <" & Remitent & ">", Rebut)

        ' The same message again, from another sender with a reply address of its own: the first
        ' send's defaults do not stay.
        Missatge.AdrecaDe = "altre@localhost.localdomain"
        Missatge.AdrecaResposta = "resposta@localhost.localdomain"
        Missatge.NomResposta = "Resposta"
        ' The same object sends again; the checks below show Reply-To follows the new values
        ' rather than the first send's fallback.
        Assert.Equal("OK", Missatge.Enviar())
        Rebut = Descodifica(EsperaMissatges(Marca, 1).Single())
        Assert.Contains("From: ""altre@localhost.localdomain"" <altre@localhost.localdomain>", Rebut)
        Assert.Contains("Reply-To: ""Resposta"" <resposta@localhost.localdomain>", Rebut)
    End Sub

    ' Plain, STARTTLS on port 110, and TLS from the first byte on another port.
    <Theory>
    <InlineData(110, False)>
    <InlineData(110, True)>
    <InlineData(995, True)>
    Public Sub BaixaIEsborraUnMissatgePerPOP3(ByVal Port As Integer, ByVal TLS As Boolean)
        Dim Marca As String = NovaMarca()
        Dim Correu As New ClientCorreu.EnviarCorreu
        ' The body line starting with a dot must come back unchanged over POP3, so the
        ' dot-stuffing is undone on download.
        Assert.Equal("OK", Correu.EnviaUnCorreu(Remitent, "", Usuari, "", "", "", "", False, "POP3 " & Marca,
                                                ".Punt" & vbCrLf & "Cos " & Marca, "", False, "localhost", 25, "", "", False))
        ' The message is left in the mailbox for POP3 to find.
        EsperaMissatges(Marca, 1, Esborra:=False)

        Assert.True(Correu.RecepcioObrirConnexio("localhost", Port, Usuari, Contrassenya, TLS))
        Dim Quants As Integer = Correu.RecepcioQuantsMissatgesHiHa()
        ' Messages are numbered from 1 to Quants.
        Dim Missatges As List(Of String) = Enumerable.Range(1, Quants).Select(Function(n) Correu.RecepcioBaixarUnMissatge(n)).ToList()
        Dim Text As String = Assert.Single(Missatges, Function(m) m.Contains("Subject: POP3 " & Marca))
        Assert.StartsWith("Return-Path: ", Text)
        Assert.EndsWith(vbCrLf & ".Punt" & vbCrLf & "Cos " & Marca & vbCrLf, Text)
        ' POP3 numbers from 1, hence the index plus one.
        Assert.True(Correu.RecepcioEliminarUnMissatge(Missatges.IndexOf(Text) + 1))
        ' A message marked deleted downloads as an empty string within the same session.
        Assert.Equal("", Correu.RecepcioBaixarUnMissatge(Missatges.IndexOf(Text) + 1))
        Correu.RecepcioTancarConnexio()

        Assert.True(Correu.RecepcioObrirConnexio("localhost", Port, Usuari, Contrassenya, TLS))
        ' The deletion takes effect once the session is closed, so the reopened mailbox has one
        ' fewer.
        Assert.Equal(Quants - 1, Correu.RecepcioQuantsMissatgesHiHa())
        Correu.RecepcioTancarConnexio()
    End Sub

    <Fact>
    Public Sub UnaConnexioPOP3RefusadaNoQuedaOberta()
        Dim Correu As New ClientCorreu.EnviarCorreu

        ' An empty user is refused; closing after a refused open must not throw.
        Assert.False(Correu.RecepcioObrirConnexio("localhost", 110, "", Contrassenya, False))
        Correu.RecepcioTancarConnexio()
        Assert.False(Correu.RecepcioObrirConnexio("localhost", 110, Usuari, "dolenta", True))
        ' After a refused TLS login the count is 0, so the connection is not left open.
        Assert.Equal(0, Correu.RecepcioQuantsMissatgesHiHa())
        Correu.RecepcioTancarConnexio()
    End Sub

End Class
