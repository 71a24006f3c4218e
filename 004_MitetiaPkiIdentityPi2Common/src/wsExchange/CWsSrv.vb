' A SOAP client proxy for one Exchange operation that sends a string and returns a string. It can
' be called synchronously, through the Begin/End pair, or through ExchangeAsync with the
' ExchangeCompleted event. The constructor sets a default endpoint and turns on default
' credentials for a local endpoint. The shadowed Url and UseDefaultCredentials properties share a
' flag, so credentials set automatically are dropped when the endpoint moves away from the local
' host. ExchangeCompletedEventArgs carries the asynchronous result to event handlers.
Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsExchange

    ''' <remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CWsSrvSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class CWsSrv
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Created on the first ExchangeAsync call and reused by every later one.
        ''' </summary>
        Private ExchangeOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Records whether the caller set UseDefaultCredentials, so the Url setter only undoes
        ''' credentials it enabled automatically.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <remarks/>
        Public Sub New()
            MyBase.New()
            ' This assignment runs the shadowed Url setter defined below.
            Me.Url = "http://authhost.example/authform/wsSp2Is.asmx"
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Enabling default credentials through the shadowed property sets the flag to
                ' True, so it is reset here to mark the setting as automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is True, so later Url changes never touch the
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' For example, an endpoint on localhost port 8080 gets credentials automatically.
                ' Moving the Url to another host then switches them off, unless the caller had set
                ' them explicitly.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        ''' <remarks/>
        Public Event ExchangeCompleted As ExchangeCompletedEventHandler

        ''' <remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Exchange", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Exchange(ByVal strXml As String) As String
            ' A synchronous SOAP call. The first element of the result array is the operation's
            ' return value.
            Dim results() As Object = Me.Invoke("Exchange", New Object() {strXml})
            Return CType(results(0),String)
        End Function

        ''' <remarks/>
        Public Function BeginExchange(ByVal strXml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke(("Exchange"), New Object() {strXml}, callback, asyncState)
        End Function

        ''' <remarks/>
        Public Function EndExchange(ByVal asyncResult As System.IAsyncResult) As String
            ' asyncResult must be the value BeginExchange returned. Any failure of the call
            ' surfaces here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <remarks/>
        Public Overloads Sub ExchangeAsync(ByVal strXml As String)
            Me.ExchangeAsync(strXml, Nothing)
        End Sub

        ''' <remarks/>
        Public Overloads Sub ExchangeAsync(ByVal strXml As String, ByVal userState As Object)
            If (Me.ExchangeOperationCompleted Is Nothing) Then
                Me.ExchangeOperationCompleted = AddressOf Me.OnExchangeOperationCompleted
            End If
            Me.InvokeAsync(("Exchange"), New Object() {strXml}, Me.ExchangeOperationCompleted, userState)
        End Sub

        Private Sub OnExchangeOperationCompleted(ByVal arg As Object)
            ' ExchangeCompletedEvent is the backing field VB creates for the event. Without a
            ' handler, the completion is dropped.
            If (Not (Me.ExchangeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExchangeCompleted(Me, New ExchangeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Only "localhost", matched case-insensitively, on a port of 1024 or higher counts as
        ''' local. A loopback IP address does not. A malformed URL makes the Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    ''' <remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ExchangeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This throws if the call failed or was cancelled, before results(0) is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

End Namespace
