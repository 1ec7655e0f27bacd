Imports System.Net

' Jobs 1 and 2 against the SMS stand-in that run-tests.sh starts (stubs/SmsAlertStub), reached
' through the proxy setting while Reference.vb keeps the provider's URL.
Public Class SmsTest

    Private Const Usuari As String = "backend"
    Private Const Contrassenya As String = "secret"

    Public Sub New()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8089")
    End Sub

    <Fact>
    Public Sub EnviaDosMissatgesIEnDonaLEstat()
        Dim Client As New ClientSMS.SMS
        Dim Id1 As String = Client.Envia(Usuari, Contrassenya, "600111222", "Primer missatge", "BackEnd", "", "")
        Dim Id2 As String = Client.Envia(Usuari, Contrassenya, "600333444", "Segon missatge", "BackEnd", "", "")

        Assert.Matches("^[0-9]+$", Id1)
        Assert.Matches("^[0-9]+$", Id2)
        Assert.NotEqual(Id1, Id2)
        Assert.Equal("SENT", Client.Estat(Usuari, Contrassenya, Id1, "600111222"))
        Assert.Equal("SENT", Client.Estat(Usuari, Contrassenya, Id2, "600333444"))
    End Sub

    <Fact>
    Public Sub UnaContrassenyaDolentaEsRebutja()
        Dim Client As New ClientSMS.SMS
        Assert.Equal("ERROR: wrong user or password", Client.Envia(Usuari, "dolenta", "600111222", "Missatge", "BackEnd", "", ""))
    End Sub

    ' A short or empty key, and one with accents, encrypt and decrypt like any other.
    <Theory>
    <InlineData("")>
    <InlineData("clau")>
    <InlineData("clau amb accents: àèéíòóú")>
    Public Sub EncriptaIDesencriptaAmbQualsevolClau(ByVal Clau As String)
        Dim Encriptat As String = ClientSMS.modEncriptacio.EncriptaString128("Missatge secret", Clau)
        Assert.DoesNotContain("ERROR", Encriptat)
        Assert.Equal("Missatge secret", ClientSMS.modEncriptacio.DesencriptaString128(Encriptat, Clau))
    End Sub

End Class
