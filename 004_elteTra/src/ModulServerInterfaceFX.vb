Option Compare Text

Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web

''' <summary>
''' Header names shared by the message inspector and the preflight invoker. PreflightSuffix is
''' appended to the name and to the message actions of each generated OPTIONS operation, so that
''' these do not clash with those of the operation they were built from.
''' </summary>
Class CorsConstants

    Friend Const Origin As String = "Origin"
    Friend Const AccessControlAllowOrigin As String = "Access-Control-Allow-Origin"
    Friend Const AccessControlRequestMethod As String = "Access-Control-Request-Method"
    Friend Const AccessControlRequestHeaders As String = "Access-Control-Request-Headers"
    Friend Const AccessControlAllowMethods As String = "Access-Control-Allow-Methods"
    Friend Const AccessControlAllowHeaders As String = "Access-Control-Allow-Headers"
    Friend Const PreflightSuffix As String = "_preflight_"

End Class

''' <summary>
''' Eine Attribute, die an Methoden angehangen werden kann, um für die Methode das CORS protokoll zu aktivieren
''' </summary>
Public Class CorsEnabledAttribute
    Inherits Attribute
    Implements IOperationBehavior

    ''' <summary>
    ''' All four behavior members are empty. The attribute works only as a marker. WCF adds it to
    ''' the behaviors of the marked operation, where EnableCorsEndpointBehavior and
    ''' addPreflightOperationen find it with Behaviors.Find.
    ''' </summary>
    Public Sub AddBindingParameters(operationDescription As OperationDescription, bindingParameters As BindingParameterCollection) Implements IOperationBehavior.AddBindingParameters

    End Sub

    Public Sub ApplyClientBehavior(operationDescription As OperationDescription, clientOperation As ClientOperation) Implements IOperationBehavior.ApplyClientBehavior

    End Sub

    Public Sub ApplyDispatchBehavior(operationDescription As OperationDescription, dispatchOperation As DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior

    End Sub

    Public Sub Validate(operationDescription As OperationDescription) Implements IOperationBehavior.Validate

    End Sub
End Class

''' <summary>
''' Ein Endpoint Verhalten, das als Basis für die notwendigen Änderungen dient
''' </summary>
Class EnableCorsEndpointBehavior
    Implements IEndpointBehavior

    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters

    End Sub

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior

    End Sub

    ''' <summary>
    ''' Runs when the host opens. Only operations carrying CorsEnabledAttribute are passed to the
    ''' inspector. The generated preflight operations carry no such attribute, so they never get the
    ''' inspector's header and set their own headers in PreflightOperation.Invoke.
    ''' </summary>
    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        Dim operations As OperationDescriptionCollection = endpoint.Contract.Operations
        Dim corsOperations = (From o In operations Where o.Behaviors.Find(Of CorsEnabledAttribute)() IsNot Nothing).ToList()
        endpointDispatcher.DispatchRuntime.MessageInspectors.Add(New CorsEnabledMessageInspector(corsOperations))
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate

    End Sub
End Class

''' <summary>
''' Fügt den Antworten der CORS-Operationen den Header Access-Control-Allow-Origin mit dem Origin der Anfrage hinzu
''' </summary>
Class CorsEnabledMessageInspector
    Implements IDispatchMessageInspector

    ''' <summary>
    ''' Names of the CORS operations. AfterReceiveRequest compares the incoming operation name
    ''' against these.
    ''' </summary>
    Private actOperationen As List(Of String)

    Public Sub New(corsOperations As List(Of OperationDescription))
        actOperationen = corsOperations.Select(Function(o) o.Name).ToList()
    End Sub

    ''' <summary>
    ''' The value returned here is the correlationState that BeforeSendReply receives for the same
    ''' call. A request with HTTP properties, whose operation name is in actOperationen, returns its
    ''' Origin header. That value is Nothing when the browser sent no Origin. Every other request
    ''' returns Nothing, which makes BeforeSendReply do nothing.
    ''' </summary>
    Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
        Dim anfrage As Object = Nothing
        ' Der Origin wird als correlationState an BeforeSendReply weitergereicht
        If request.Properties.TryGetValue(HttpRequestMessageProperty.Name, anfrage) AndAlso actOperationen.Contains(TryCast(request.Properties("HttpOperationName"), String)) Then
            Return CType(anfrage, HttpRequestMessageProperty).Headers(CorsConstants.Origin)
        End If
        Return Nothing
    End Function

    Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
        Dim origin As String = TryCast(correlationState, String)
        Dim antwort As Object = Nothing
        ' With no origin there is nothing to echo, so a non-browser client or a non-CORS operation
        ' gets an unchanged reply.
        If origin Is Nothing OrElse reply Is Nothing Then Exit Sub
        ' Reusing an existing response property keeps the status code and headers the operation
        ' may already have set. A new property is created and attached only when the reply has
        ' none.
        If Not reply.Properties.TryGetValue(HttpResponseMessageProperty.Name, antwort) Then
            antwort = New HttpResponseMessageProperty
            reply.Properties.Add(HttpResponseMessageProperty.Name, antwort)
        End If
        CType(antwort, HttpResponseMessageProperty).Headers.Add(CorsConstants.AccessControlAllowOrigin, origin)
    End Sub
End Class

''' <summary>
''' ServiceHost mit CORS: legt den Endpunkt für den Service-Vertrag der Klasse an, ergänzt zu den CORS-Operationen die
''' Preflight-Operationen (OPTIONS) und hängt WebHttpBehavior und EnableCorsEndpointBehavior an
''' </summary>
Class CorsEnabledServiceHost
    Inherits ServiceHost

    ''' <summary>
    ''' Builds exactly one endpoint, at the relative address "", on the given binding. When the
    ''' binding is Nothing, as CorsEnabledServiceHostFactory passes it, a default WebHttpBinding is
    ''' used.
    ''' </summary>
    Public Sub New(serviceType As Type, baseAddresses() As Uri, binding As WebHttpBinding)
        MyBase.New(serviceType, baseAddresses)
        Dim vertrag As Type = Nothing
        ' Bei mehreren Verträgen (z.B. ClassServerInterfaceWebEx) gilt der mit CORS-Operationen, den WebHttpBinding tragen kann (ohne Callback, Session nicht Pflicht)
        For Each i In serviceType.GetInterfaces()
            Dim vertragAttribut = CType(Attribute.GetCustomAttribute(i, GetType(ServiceContractAttribute), False), ServiceContractAttribute)
            ' Interfaces with a callback contract or a required session are skipped. The first
            ' remaining contract is taken. A later eligible one replaces it only if it has a
            ' method marked CorsEnabled. Example: interfaces A (no CORS) and B (with CORS), in
            ' GetInterfaces order, give B. If both have CORS methods, the last one wins.
            If vertragAttribut IsNot Nothing AndAlso vertragAttribut.CallbackContract Is Nothing AndAlso vertragAttribut.SessionMode <> SessionMode.Required AndAlso (vertrag Is Nothing OrElse i.GetMethods().Any(Function(m) m.IsDefined(GetType(CorsEnabledAttribute), False))) Then vertrag = i
        Next
        ' Der Endpunkt entsteht schon hier, damit openKanal ihn vor dem Öffnen einstellen kann
        Dim endpoint = AddServiceEndpoint(vertrag, If(binding, New WebHttpBinding()), "")
        ' The preflight operations must be in the contract before the behaviors run.
        ' WebHttpBehavior then gives them dispatch operations and routes OPTIONS requests to them.
        addPreflightOperationen(endpoint.Contract)
        ' WebHttpBehavior maps the WebGet/WebInvoke templates and verbs.
        ' EnableCorsEndpointBehavior adds the inspector that sets Access-Control-Allow-Origin on
        ' ordinary replies.
        endpoint.Behaviors.Add(New WebHttpBehavior())
        endpoint.Behaviors.Add(New EnableCorsEndpointBehavior())
    End Sub

    ''' <summary>
    ''' Groups the CORS operations by URI path and adds one OPTIONS operation per distinct path.
    ''' Each group collects the HTTP methods of all operations that share that path.
    ''' </summary>
    Private Sub addPreflightOperationen(contract As ContractDescription)
        Dim methoden As New Dictionary(Of String, List(Of String))
        Dim vorlage As String, methode As String
        For Each op In contract.Operations.Where(Function(o) o.Behaviors.Find(Of CorsEnabledAttribute)() IsNot Nothing).ToList()
            Dim wga = op.Behaviors.Find(Of WebGetAttribute)()
            Dim wia = op.Behaviors.Find(Of WebInvokeAttribute)()
            If wga IsNot Nothing Then
                vorlage = wga.UriTemplate
                methode = "GET"
            Else
                vorlage = If(wia Is Nothing, Nothing, wia.UriTemplate)
                ' A WebInvoke without Method counts as POST. An operation with neither attribute
                ' is also treated as POST.
                methode = If(wia Is Nothing OrElse wia.Method Is Nothing, "POST", wia.Method)
            End If
            ' Ohne UriTemplate gilt der Name der Operation als Pfad
            vorlage = If(vorlage, op.Name).Split("?"c)(0)
            ' The list stored in the dictionary is the same object that was handed to that path's
            ' PreflightOperation. Adding a method here therefore extends that preflight's
            ' Allow-Methods. Example: GET "items/{id}" and DELETE "items/{id}" give one preflight
            ' that answers "GET,DELETE". The key is compared by the dictionary's default comparer.
            If methoden.ContainsKey(vorlage) Then
                methoden(vorlage).Add(methode)
                Continue For
            End If
            methoden.Add(vorlage, New List(Of String) From {methode})

            ' The input body is a single part of type Message, and the return value is a Message.
            ' The invoker therefore receives the raw request and returns a raw reply. Actions are
            ' taken from the input and output messages of the source operation, with the suffix
            ' added.
            Dim preflight As New OperationDescription(op.Name & CorsConstants.PreflightSuffix, contract)
            Dim eingang As New MessageDescription(op.Messages(0).Action & CorsConstants.PreflightSuffix, MessageDirection.Input)
            eingang.Body.Parts.Add(New MessagePartDescription("input", contract.Namespace) With {.Index = 0, .Type = GetType(Message)})
            preflight.Messages.Add(eingang)
            Dim ausgang As New MessageDescription(op.Messages(1).Action & CorsConstants.PreflightSuffix, MessageDirection.Output)
            ausgang.Body.ReturnValue = New MessagePartDescription(preflight.Name & "Return", contract.Namespace) With {.Type = GetType(Message)}
            preflight.Messages.Add(ausgang)
            ' The same template, with the query part stripped, plus the OPTIONS verb. This makes
            ' the browser's preflight for that path land on this operation.
            preflight.Behaviors.Add(New WebInvokeAttribute With {.UriTemplate = vorlage, .Method = "OPTIONS"})
            ' Gives the generated operation the serializer behavior that regular contract
            ' operations carry.
            preflight.Behaviors.Add(New DataContractSerializerOperationBehavior(preflight))
            ' The reply action and the shared method list of this path are handed to the invoker.
            preflight.Behaviors.Add(New PreflightOperation(ausgang.Action, methoden(vorlage)))
            contract.Operations.Add(preflight)
        Next
    End Sub

    ''' <summary>
    ''' Beantwortet die OPTIONS-Anfrage des Browsers mit den erlaubten Methoden und Headern
    ''' </summary>
    Private Class PreflightOperation
        Implements IOperationBehavior, IOperationInvoker

        ''' <summary>
        ''' Action given to the reply message. It equals the action of the preflight's output
        ''' message description.
        ''' </summary>
        Private actReplyAction As String
        ''' <summary>
        ''' Shared list of allowed HTTP methods for the path. It can still grow while
        ''' addPreflightOperationen runs.
        ''' </summary>
        Private actMethoden As List(Of String)

        Public Sub New(replyAction As String, methoden As List(Of String))
            actReplyAction = replyAction
            actMethoden = methoden
        End Sub

        ''' <summary>
        ''' Replaces the default invoker, so no method of the service instance is ever called for a
        ''' preflight.
        ''' </summary>
        Public Sub ApplyDispatchBehavior(operationDescription As OperationDescription, dispatchOperation As DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior
            dispatchOperation.Invoker = Me
        End Sub

        ''' <summary>
        ''' The reply never has a body, because SuppressEntityBody is set. CORS headers are added
        ''' only when Origin is present and the requested method is absent or in actMethoden. The
        ''' comparison is made by List.Contains. Example: Origin present, Request-Method "PUT", list
        ''' {GET, DELETE}: the reply has no CORS headers, so the browser refuses the real call.
        ''' Requested headers are echoed back unchanged.
        ''' </summary>
        Public Function Invoke(instance As Object, inputs() As Object, ByRef outputs() As Object) As Object Implements IOperationInvoker.Invoke
            Dim anfrage = CType(CType(inputs(0), Message).Properties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
            Dim antwort As New HttpResponseMessageProperty With {.SuppressEntityBody = True}
            Dim origin As String = anfrage.Headers(CorsConstants.Origin)
            Dim methode As String = anfrage.Headers(CorsConstants.AccessControlRequestMethod)
            Dim headers As String = anfrage.Headers(CorsConstants.AccessControlRequestHeaders)
            ' The preflight has no out parameters.
            outputs = New Object() {}
            If origin IsNot Nothing AndAlso (methode Is Nothing OrElse actMethoden.Contains(methode)) Then
                antwort.Headers.Add(CorsConstants.AccessControlAllowOrigin, origin)
                antwort.Headers.Add(CorsConstants.AccessControlAllowMethods, String.Join(",", actMethoden))
                If headers IsNot Nothing Then antwort.Headers.Add(CorsConstants.AccessControlAllowHeaders, headers)
            End If
            ' MessageVersion.None fits plain HTTP without an envelope. The HTTP details travel in
            ' the response property added next.
            Dim reply As Message = Message.CreateMessage(MessageVersion.None, actReplyAction)
            reply.Properties.Add(HttpResponseMessageProperty.Name, antwort)
            Return reply
        End Function

        ''' <summary>
        ''' One slot, filled with the raw request Message that Invoke reads as inputs(0).
        ''' </summary>
        Public Function AllocateInputs() As Object() Implements IOperationInvoker.AllocateInputs
            Return New Object(0) {}
        End Function

        ''' <summary>
        ''' Only the synchronous path is used, so InvokeBegin and InvokeEnd just throw.
        ''' </summary>
        Public ReadOnly Property IsSynchronous As Boolean Implements IOperationInvoker.IsSynchronous
            Get
                Return True
            End Get
        End Property

        Public Function InvokeBegin(instance As Object, inputs() As Object, callback As AsyncCallback, state As Object) As IAsyncResult Implements IOperationInvoker.InvokeBegin
            Throw New NotSupportedException
        End Function

        Public Function InvokeEnd(instance As Object, ByRef outputs() As Object, result As IAsyncResult) As Object Implements IOperationInvoker.InvokeEnd
            Throw New NotSupportedException
        End Function

        Public Sub AddBindingParameters(operationDescription As OperationDescription, bindingParameters As BindingParameterCollection) Implements IOperationBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(operationDescription As OperationDescription, clientOperation As ClientOperation) Implements IOperationBehavior.ApplyClientBehavior
        End Sub

        Public Sub Validate(operationDescription As OperationDescription) Implements IOperationBehavior.Validate
        End Sub
    End Class
End Class

''' <summary>
''' Eine Service Host Factory, die verwendet werden sollte, um die RESTful Services anzubinden
''' </summary>
Friend Class CorsEnabledServiceHostFactory
    Inherits ServiceHostFactory

    ''' <summary>
    ''' Passes no binding, so the host falls back to a default WebHttpBinding.
    ''' </summary>
    Protected Overrides Function CreateServiceHost(serviceType As Type, baseAddresses() As Uri) As ServiceHost
        Return New CorsEnabledServiceHost(serviceType, baseAddresses, Nothing)
    End Function
End Class

''' <summary>
''' Context für die Provisionierung des aBStudios im Web
''' </summary>
<ServiceBehavior(UseSynchronizationContext:=False)>
Public Class ClassServerInterfaceHtml
    Implements IServerInterfaceHtml

    ''' <summary>
    ''' Bereitstellen von Dateien im aBStudio
    ''' </summary>
    Public Function ProvideEbene0() As IO.Stream Implements IServerInterfaceHtml.ProvideEbene0
        ' Entry page without a path: always the login page in the web folder. On any exception,
        ' showError is called and Nothing is returned.
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebOrdner() & "\aBLogin.html", True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function

    Public Function ProvideEbene1(datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene1
        Dim res As IO.Stream = Nothing
        Try
            ' Because of Option Compare Text, this comparison ignores case, so "INDEX.HTML" also
            ' redirects. Example: "index.html?x=1" answers 302 Found with Location
            ' "aBLogin.html?x=1" and no stream.
            If (datei = "index.html") Then
                Dim loginPage As String = "aBLogin.html" & WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.Query
                WebOperationContext.Current.OutgoingResponse.StatusCode = Net.HttpStatusCode.Found
                WebOperationContext.Current.OutgoingResponse.Location = loginPage
            Else
                res = doProvideFile(getWebDatei(datei), True)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Same pattern one folder level deeper. The segments are joined and checked by getWebDatei.
    ''' </summary>
    Public Function ProvideEbene2(ordner As String, datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene2
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebDatei(ordner, datei), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Two folder levels. A path outside the web folder throws inside getWebDatei and ends in the
    ''' catch below.
    ''' </summary>
    Public Function ProvideEbene3(ordner1 As String, ordner2 As String, datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene3
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebDatei(ordner1, ordner2, datei), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Three folder levels. This is the deepest path any of these methods accepts.
    ''' </summary>
    Public Function ProvideEbene4(ordner1 As String, ordner2 As String, ordner3 As String, datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene4
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebDatei(ordner1, ordner2, ordner3, datei), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Setzt den Dateipfad im Webordner zusammen und stellt sicher, dass er im Webordner bleibt
    ''' </summary>
    Private Function getWebDatei(ParamArray teile() As String) As String
        ' The segments are joined with backslashes under the web folder.
        Dim basis As String = getWebOrdner()
        Dim pfad As String = basis & "\" & String.Join("\", teile)
        ' A trailing backslash is forced onto the base. Otherwise a sibling folder such as "web2"
        ' would pass the prefix test for base "web".
        Dim basisVoll As String = IO.Path.GetFullPath(basis & "\")
        If Not basisVoll.EndsWith("\") Then basisVoll &= "\"
        ' GetFullPath resolves ".." segments. Example: "..\x.txt" resolves outside the base, fails
        ' the prefix test and throws UnauthorizedAccessException.
        Dim pfadVoll As String = IO.Path.GetFullPath(pfad)
        If Not pfadVoll.StartsWith(basisVoll, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Datei liegt nicht im Webordner")
        End If
        Return pfad
    End Function


End Class
