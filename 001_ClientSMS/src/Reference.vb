Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="SmsAlertBinding", [Namespace]:="http://smsalert.leadermobile.es/webservice/4/")>  _
Partial Public Class SmsAlertService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Cached lazily by sendSMSAsync so every asynchronous send on this instance reuses one
    ''' delegate that routes completion back into OnsendSMSOperationCompleted.
    ''' </summary>
    Private sendSMSOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Same lazily cached completion delegate as the send one, used only by statusSMSAsync and
    ''' pointing at OnstatusSMSOperationCompleted.
    ''' </summary>
    Private statusSMSOperationCompleted As System.Threading.SendOrPostCallback
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' Default endpoint for every call; callers can assign Url again after construction to send
        ' requests elsewhere, since each Invoke variant reads it at call time.
        Me.Url = "http://smsalert.leadermobile.es/webservice/"
    End Sub
    
    '''<remarks/>
    Public Event sendSMSCompleted As sendSMSCompletedEventHandler
    
    '''<remarks/>
    Public Event statusSMSCompleted As statusSMSCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://smsalert.leadermobile.es/webservice/4/sendSMS", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
    Public Function sendSMS(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal id As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal psw As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal [to] As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal text As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal from As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal [date] As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal time As String) As <System.Xml.Serialization.XmlElementAttribute("response", [Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> String
        ' Invoke serializes the seven arguments in this exact order as separate body elements
        ' (bare parameter style), sends them synchronously and throws if the service returns a
        ' SOAP fault, so reordering this array changes which value lands in which element.
        Dim results() As Object = Me.Invoke("sendSMS", New Object() {id, psw, [to], text, from, [date], time})
        ' The single element of the results array is the deserialized response element; the string
        ' comes back unparsed and its meaning is left to the caller.
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginsendSMS(ByVal id As String, ByVal psw As String, ByVal [to] As String, ByVal text As String, ByVal from As String, ByVal [date] As String, ByVal time As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the request without blocking; the caller must later pass the returned
        ' IAsyncResult to EndsendSMS to get the response or any error.
        Return Me.BeginInvoke("sendSMS", New Object() {id, psw, [to], text, from, [date], time}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndsendSMS(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke waits until the request started by BeginsendSMS has finished and rethrows any
        ' failure from it, so this line can throw even though the begin call did not.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub sendSMSAsync(ByVal id As String, ByVal psw As String, ByVal [to] As String, ByVal text As String, ByVal from As String, ByVal [date] As String, ByVal time As String)
        ' Passing Nothing as userState means the operation cannot be told apart from others when
        ' calling CancelAsync.
        Me.sendSMSAsync(id, psw, [to], text, from, [date], time, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub sendSMSAsync(ByVal id As String, ByVal psw As String, ByVal [to] As String, ByVal text As String, ByVal from As String, ByVal [date] As String, ByVal time As String, ByVal userState As Object)
        ' The delegate is built only on first use and then kept in the field, so repeated async
        ' sends do not allocate a new one each time.
        If (Me.sendSMSOperationCompleted Is Nothing) Then
            Me.sendSMSOperationCompleted = AddressOf Me.OnsendSMSOperationCompleted
        End If
        ' InvokeAsync returns at once; when the request ends, the cached delegate runs with an
        ' InvokeCompletedEventArgs carrying the results, error, cancelled flag and this userState.
        Me.InvokeAsync("sendSMS", New Object() {id, psw, [to], text, from, [date], time}, Me.sendSMSOperationCompleted, userState)
    End Sub
    
    Private Sub OnsendSMSOperationCompleted(ByVal arg As Object)
        ' sendSMSCompletedEvent is the backing field of the sendSMSCompleted event and stays
        ' Nothing while no handler is attached, in which case the result is dropped.
        If (Not (Me.sendSMSCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, error and cancellation are copied into the typed args, so a handler reading
            ' Result gets the response string or an exception.
            RaiseEvent sendSMSCompleted(Me, New sendSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://smsalert.leadermobile.es/webservice/4/statusSMS", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
    Public Function statusSMS(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal id As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal psw As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal msgID As String, <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> ByVal [to] As String) As <System.Xml.Serialization.XmlElementAttribute("response", [Namespace]:="http://smsalert.leadermobile.es/webservice/4/")> String
        ' Same synchronous pattern as sendSMS but with four arguments; msgID and to are sent in
        ' that order after the credentials.
        Dim results() As Object = Me.Invoke("statusSMS", New Object() {id, psw, msgID, [to]})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginstatusSMS(ByVal id As String, ByVal psw As String, ByVal msgID As String, ByVal [to] As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Asynchronous begin half of statusSMS; pair it with EndstatusSMS using the returned
        ' IAsyncResult.
        Return Me.BeginInvoke("statusSMS", New Object() {id, psw, msgID, [to]}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndstatusSMS(ByVal asyncResult As System.IAsyncResult) As String
        ' Blocks until the status request finishes and rethrows any error raised while it ran.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub statusSMSAsync(ByVal id As String, ByVal psw As String, ByVal msgID As String, ByVal [to] As String)
        ' Forwards with a Nothing userState, so this call cannot be singled out for cancellation.
        Me.statusSMSAsync(id, psw, msgID, [to], Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub statusSMSAsync(ByVal id As String, ByVal psw As String, ByVal msgID As String, ByVal [to] As String, ByVal userState As Object)
        ' Lazily creates and keeps the status completion delegate, mirroring the send path.
        If (Me.statusSMSOperationCompleted Is Nothing) Then
            Me.statusSMSOperationCompleted = AddressOf Me.OnstatusSMSOperationCompleted
        End If
        ' Completion arrives later through OnstatusSMSOperationCompleted with the userState given
        ' here.
        Me.InvokeAsync("statusSMS", New Object() {id, psw, msgID, [to]}, Me.statusSMSOperationCompleted, userState)
    End Sub
    
    Private Sub OnstatusSMSOperationCompleted(ByVal arg As Object)
        ' statusSMSCompletedEvent is Nothing when nobody handles statusSMSCompleted, so no event
        ' args are built in that case.
        If (Not (Me.statusSMSCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent statusSMSCompleted(Me, New statusSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Exposes the base cancellation publicly; userState must be the object given to
        ' sendSMSAsync or statusSMSAsync for that operation to be cancelled.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class sendSMSCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw results array from the finished call; it is read only after the base class confirms
    ''' there was no error or cancellation.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend so that only the service class in this assembly builds these args from a completed
    ''' invoke.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws if the operation failed or was cancelled, so results is indexed only after a
            ' call that completed normally.
            Me.RaiseExceptionIfNecessary
            ' Index 0 holds the response string, matching what sendSMS returns synchronously.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class statusSMSCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the finished status call's results for the Result property.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Rethrows the stored error or signals cancellation before results is touched.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
Public Delegate Sub sendSMSCompletedEventHandler(ByVal sender As Object, ByVal e As sendSMSCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
Public Delegate Sub statusSMSCompletedEventHandler(ByVal sender As Object, ByVal e As statusSMSCompletedEventArgs)
