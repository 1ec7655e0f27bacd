Imports System.Runtime.InteropServices

''' <summary>
''' The three GUID constants below identify the COM class, its interface and its events, so they
''' must stay unchanged for COM clients that are already registered.
''' </summary>
<ComClass(SMS.ClassId, SMS.InterfaceId, SMS.EventsId)> _
Public Class SMS

    ' Simply assign new GUIDs here.
    Public Const ClassId As String = "98349785-8BE2-4604-848D-F5B103D61715"
    Public Const InterfaceId As String = "36613EE9-125F-493d-9968-771E18C2226A"
    Public Const EventsId As String = "A036F02F-F87E-4548-A536-7DD7EA8E62B5"

    Public Function Envia(ByVal Usuari As String, ByVal Contrassenya As String, ByVal TelDesti As String, ByVal Texte As String, ByVal Remitent As String, ByVal strData As String, ByVal Hora As String) As String
        ' A new service proxy is created for each call, so it uses the default URL and shares no
        ' state between calls.
        Dim ws As New ClientSMS.SmsAlertService
        ' The password goes through CalculaHash before being sent; the service response string is
        ' returned unchanged.
        Envia = ws.sendSMS(Usuari, CalculaHash(Contrassenya), TelDesti, Texte, Remitent, strData, Hora)
    End Function
    Public Function Estat(ByVal Usuari As String, ByVal Contrassenya As String, ByVal IdMissatge As String, ByVal NumTel As String) As String
        ' Uses its own fresh proxy just like Envia.
        Dim ws As New ClientSMS.SmsAlertService
        Estat = ws.statusSMS(Usuari, CalculaHash(Contrassenya), IdMissatge, NumTel)
    End Function
End Class
