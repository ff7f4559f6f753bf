' Hosts a WCF REST web server on localhost and answers requests with file contents plus matching
' HTTP headers. startWebServer builds a WebHttpBinding, widens its limits through initWebBinding,
' creates either a CORS-enabled host or a plain ServiceHost with web behaviors, and opens it
' through openKanal. doProvideFile loads a file into a MemoryStream, and setMimeType then sets
' Content-disposition, ContentLength and, through doSetMimeType, ContentType. These helpers write
' to WebOperationContext.Current, so they must run inside a service operation. Option Compare Text
' makes every Select Case on extensions case-insensitive, so "PDF" matches "pdf".
Option Compare Text

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Net

Imports System.Net.Security
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Public Module ModulServerInterfaceHtml

	''' <summary>
	''' Starten und Öffnen des WebServers (Webservice und Dateizugriff)
	''' </summary>
	''' <param name="serverPort">Port auf dem der Server arbeitet</param>
	''' <param name="klassenTyp">Klasse des Servers (Application)</param>
	''' <param name="interfaceTyp">Klasse mit der WebMethoden (Interface)</param>
	''' <param name="klasse">Name der Klasse des Servers (Application)</param>
	''' <param name="flagScriptEnablingBehavior">WebScriptEnablingBehavior einsetzen ja/nein</param>
	''' <returns>Liefert das WebServerObjekt zurück bei erfolg</returns>
	Public Function startWebServer(ByVal serverPort As Integer, ByVal ssl As Boolean, ByVal klassenTyp As System.Type, ByVal interfaceTyp As System.Type,
								   ByVal klasse As String, ByVal flagScriptEnablingBehavior As Boolean, ByVal flagCors As Boolean) As ServiceHost

		Dim protokoll As String
		Dim kanal As ServiceHost = Nothing
		Dim result As ServiceHost = Nothing

		Dim binding As WebHttpBinding
		Dim endpoint As ServiceEndpoint

		Try

			If ssl Then
				protokoll = "https"
				' Transport mode makes the binding require HTTPS, which matches the "https" scheme
				' chosen above.
				binding = New WebHttpBinding(WebHttpSecurityMode.Transport)
			Else
				protokoll = "http"
				binding = New WebHttpBinding()
			End If

			' Grunddaten webServer
			protokoll += "://localhost:" + CStr(serverPort)
			If klasse <> "" Then protokoll += "/" + klasse


			' Limits must be set before the binding is handed to a host, because both branches
			' below pass it on.
			initWebBinding(binding)

			Dim hinweisCORS As String = klassenTyp.ToString
			If flagCors Then

				Dim uris() As Uri = {New Uri(protokoll)}
				' In this branch the base address and binding go to CorsEnabledServiceHost, and no
				' endpoint or behavior is added here.
				kanal = New CorsEnabledServiceHost(klassenTyp, uris, binding)
				hinweisCORS += " (CORS)"
			Else

				kanal = New ServiceHost(klassenTyp)
				endpoint = kanal.AddServiceEndpoint(interfaceTyp, binding, protokoll)
				If flagScriptEnablingBehavior Then endpoint.Behaviors.Add(New WebScriptEnablingBehavior)
				' WebHttpBehavior is added in every non-CORS case so the endpoint dispatches plain
				' HTTP requests to the interface's web methods.
				endpoint.Behaviors.Add(New WebHttpBehavior())

			End If

			' openKanal raises serializer limits on all endpoints, opens the host and shows a
			' message; on failure result stays Nothing, so callers must test for Nothing.
			If openKanal(kanal, protokoll, serverPort, klassenTyp.ToString) Then result = kanal

		Catch ex As Exception
			showError(ex, 0, "")
		End Try


		Return (result)

	End Function


	Public Function doProvideFile(ByVal datei As String, Optional ByVal initWebHeaderAndType As Boolean = True) As Stream
           Dim stream As Stream = Nothing
           Try
               ' A missing file yields status 404 and a short text body, returned without any
               ' content headers.
               If Not existDatei(datei) Then
                   WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.NotFound
                   stream = stringToStream("Fehler: Datei nicht gefunden.")
                   Return stream
               End If

               Dim bytes() As Byte = loadBytes(datei, System.Text.Encoding.UTF8)
               ' Exit Function here returns Nothing, not an error stream.
               If bytes Is Nothing Then Exit Function
               stream = New MemoryStream(bytes)

               ' Callers pass False to send the stream without download, length or type headers.
               If initWebHeaderAndType Then setMimeType(datei, bytes.Length)

           Catch ex As Exception
               showError(ex, 0, "")
           End Try
           Return stream
       End Function

	Public Sub setMimeType(ByVal datei As String, ByVal len As Long)
		Try
			' Only the file name after the last backslash is kept, so the Content-disposition
			' header never exposes the server path.
			datei = getName(datei, "\")
			Dim endung As String = getExtension(datei)

			Select Case endung

				Case "html", "htm"

					' kein Download

				Case Else

					' Example: "C:\data\report.pdf" gives attachment;filename="report.pdf", so the
					' browser saves it instead of showing it.
					WebOperationContext.Current.OutgoingResponse.Headers.Add("Content-disposition", "attachment;filename=""" + datei + """")

			End Select


			' OK dies ist notwendig siehe https://stackoverflow.com/questions/32172215/missing-file-when-downloading-gzip-in-angularjs/32173274
			' und auch alle Erkenntnisse hier : https://stackoverflow.com/questions/52265633/angular-httpclient-doesnt-emit-download-progress-events

			WebOperationContext.Current.OutgoingResponse.ContentLength = len

			' Runs after ContentLength is set.
			doSetMimeType(endung)


		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

	Public Sub doSetMimeType(ByVal endung As String)
		Try

			' An extension not listed leaves ContentType unset.
			Select Case endung

				Case "mp3"
					WebOperationContext.Current.OutgoingResponse.ContentType = "audio/mpeg"
				Case "html", "htm"
					WebOperationContext.Current.OutgoingResponse.ContentType = "text/html"
				Case "css"
					WebOperationContext.Current.OutgoingResponse.ContentType = "text/css"
				Case "rtf"
					WebOperationContext.Current.OutgoingResponse.ContentType = "text/rtf"
				Case "txt"
					WebOperationContext.Current.OutgoingResponse.ContentType = "text/plain"
				Case "png"
					WebOperationContext.Current.OutgoingResponse.ContentType = "image/png"
				Case "ico"
					WebOperationContext.Current.OutgoingResponse.ContentType = "image/x-icon"
				Case "jpg", "jpeg", "jpe"
					WebOperationContext.Current.OutgoingResponse.ContentType = "image/jpeg"
				Case "tif", "tiff"
					WebOperationContext.Current.OutgoingResponse.ContentType = "image/tiff"
				Case "pdf"
					WebOperationContext.Current.OutgoingResponse.ContentType = "application/pdf"
				Case "doc", "docx", "docm"
					WebOperationContext.Current.OutgoingResponse.ContentType = "application/msword"
				Case "xls", "xlsx", "xlsm"
					WebOperationContext.Current.OutgoingResponse.ContentType = "application/msexcel"

				Case "js"
					WebOperationContext.Current.OutgoingResponse.ContentType = "application/x-javascript"
				Case "eml"
					WebOperationContext.Current.OutgoingResponse.ContentType = "message/rfc822"

			End Select
		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

	''' <summary>
	''' Liefert den lokalen WebOrdner
	''' </summary>
	''' <returns></returns>
	Public Function getWebOrdner() As String
		Dim result As String = ""
		Try

			' A "webAppOrdner" option on the command line takes precedence; otherwise the folder
			' is "webapp" below the install path.
			result = getOption(getCmdLine(), "webAppOrdner")
			If result = "" Then result = (InstallPfad(False) + "\webapp")

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
		Return (result)
	End Function

	''' <summary>
	''' Initialiserung des Webdienstes 
	''' </summary>
	''' <param name="binding"></param>
	Public Sub initWebBinding(ByVal binding As WebHttpBinding)

		Try

			' Message, buffer and pool limits all get Integer.MaxValue so large files are not
			' rejected; the receive timeout is seven days.
			binding.MaxReceivedMessageSize = Integer.MaxValue
			binding.MaxBufferSize = Integer.MaxValue
			binding.MaxBufferPoolSize = Integer.MaxValue
			binding.ReceiveTimeout = New TimeSpan(7, 0, 0, 0)

			' folgende Zeile macht JSON im Browser möglich!!!!
			' siehe auch : https://stackoverflow.com/questions/22641549/format-json-in-browser
			' https://docs.microsoft.com/en-us/dotnet/framework/wcf/feature-details/how-to-specify-cross-domain-access

			binding.CrossDomainScriptAccessEnabled = True

		Catch ex As Exception
			showError(ex, 0, "")
		End Try
	End Sub

End Module
