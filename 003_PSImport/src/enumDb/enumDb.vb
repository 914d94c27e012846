' A SOAP client for a web service with two operations: About returns a string, and ElveTia returns
' a DataSet. Each operation has a blocking form and an event-based async form. The async form
' caches a completion callback, starts InvokeAsync, and on completion raises an event whose args
' expose Result, which rethrows the call's error or cancellation. The service URL comes from
' application settings. Default credentials are switched on automatically for a localhost URL on a
' port of 1024 or higher, unless the caller has set UseDefaultCredentials.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace enumDb

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://tempuri.org/")> _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Created on the first AboutAsync call and reused by later calls.
        ''' </summary>
        Private AboutOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Created on the first ElveTiaAsync call and reused by later calls.
        ''' </summary>
        Private ElveTiaOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' True once the credential choice is the caller's, either by setting UseDefaultCredentials
        ''' or because the starting URL is not local. False means the constructor switched default
        ''' credentials on by itself.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' Goes through the shadowed Url setter below, so the credential rule there applies to
            ' the starting URL too.
            Me.Url = My.MySettings.Default.PSImport_enumDb_Service
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Turns default credentials off only when moving from a local URL to a non-local
                ' one and the constructor had switched them on. A value set by the caller is never
                ' overridden.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is updated last, so the check above still compares the old URL with
                ' the new one.
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment, even of the current value, marks the choice as explicit and
                ' stops the Url setter from changing it.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        '''<remarks/>
        Public Event AboutCompleted As AboutCompletedEventHandler

        '''<remarks/>
        Public Event ElveTiaCompleted As ElveTiaCompletedEventHandler

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/About", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function About() As String
            ' The operation takes no arguments, and the first element of the results array is the
            ' service's return value.
            Dim results() As Object = Me.Invoke("About", New Object(-1) {})
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub AboutAsync()
            Me.AboutAsync(Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub AboutAsync(ByVal userState As Object)
            ' Binds the completion handler only once, however many async calls are made.
            If (Me.AboutOperationCompleted Is Nothing) Then
                Me.AboutOperationCompleted = AddressOf Me.OnAboutOperationCompleted
            End If
            ' Returns at once. OnAboutOperationCompleted receives the outcome, with userState
            ' passed through unchanged.
            Me.InvokeAsync("About", New Object(-1) {}, Me.AboutOperationCompleted, userState)
        End Sub

        Private Sub OnAboutOperationCompleted(ByVal arg As Object)
            ' AboutCompletedEvent is the event's implicit backing field; it is Nothing when no
            ' handler is attached, and the outcome is then dropped.
            If (Not (Me.AboutCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs holding results, error, cancel
                ' flag and user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AboutCompleted(Me, New AboutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ElveTia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ElveTia() As System.Data.DataSet
            ' Same pattern as About, but the single result is cast to a DataSet, which Main reads
            ' engine rows from.
            Dim results() As Object = Me.Invoke("ElveTia", New Object(-1) {})
            Return CType(results(0), System.Data.DataSet)
        End Function

        '''<remarks/>
        Public Overloads Sub ElveTiaAsync()
            Me.ElveTiaAsync(Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub ElveTiaAsync(ByVal userState As Object)
            ' Binds the completion handler only once, however many async calls are made.
            If (Me.ElveTiaOperationCompleted Is Nothing) Then
                Me.ElveTiaOperationCompleted = AddressOf Me.OnElveTiaOperationCompleted
            End If
            Me.InvokeAsync("ElveTia", New Object(-1) {}, Me.ElveTiaOperationCompleted, userState)
        End Sub

        Private Sub OnElveTiaOperationCompleted(ByVal arg As Object)
            ' Raises ElveTiaCompleted only if a handler is attached.
            If (Not (Me.ElveTiaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ElveTiaCompleted(Me, New ElveTiaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call started with the same userState object.
            MyBase.CancelAsync(userState)
        End Sub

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

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class AboutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw results of the completed call; the first element is the return value.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so Result never returns a value from
                ' an unsuccessful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ElveTiaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw results of the completed ElveTia call.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws if the call failed or was cancelled, before the cast to DataSet.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
    Public Delegate Sub AboutCompletedEventHandler(ByVal sender As Object, ByVal e As AboutCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
    Public Delegate Sub ElveTiaCompletedEventHandler(ByVal sender As Object, ByVal e As ElveTiaCompletedEventArgs)

End Namespace
