Option Compare Text

Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web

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

    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        Dim operations As OperationDescriptionCollection = endpoint.Contract.Operations
        Dim corsOperations = (From o In operations Where o.Behaviors.Find(Of CorsEnabledAttribute)() IsNot Nothing).ToList()
        endpointDispatcher.DispatchRuntime.MessageInspectors.Add(New CorsEnabledMessageInspector(corsOperations))
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate

    End Sub
End Class

''' <summary>
''' Eine Service Host Factory, die verwendet werden sollte, um die RESTful Services anzubinden
''' </summary>
Friend Class CorsEnabledServiceHostFactory
    Inherits ServiceHostFactory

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

    Public Function ProvideEbene2(ordner As String, datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene2
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebDatei(ordner, datei), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function

    Public Function ProvideEbene3(ordner1 As String, ordner2 As String, datei As String) As IO.Stream Implements IServerInterfaceHtml.ProvideEbene3
        Dim res As IO.Stream = Nothing
        Try
            res = doProvideFile(getWebDatei(ordner1, ordner2, datei), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return res
    End Function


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
        Dim basis As String = getWebOrdner()
        Dim pfad As String = basis & "\" & String.Join("\", teile)
        Dim basisVoll As String = IO.Path.GetFullPath(basis & "\")
        If Not basisVoll.EndsWith("\") Then basisVoll &= "\"
        Dim pfadVoll As String = IO.Path.GetFullPath(pfad)
        If Not pfadVoll.StartsWith(basisVoll, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Datei liegt nicht im Webordner")
        End If
        Return pfad
    End Function


End Class
