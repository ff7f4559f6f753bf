' Opens and closes a temporary database in a subfolder of the current application's data folder,
' starts the touch web client for an application, and reserves HTTP URL prefixes through netsh.
' loadTempApplikation relies on doLoadTempApplikation to open and log in, then checks object
' versions against the original and closes the copy again on a mismatch. touchAufrufen either
' probes the remote server or starts the local touch service, reserving its URL first through
' urlAclSetzen, then builds the start URL and opens it. Errors go to showError instead of being
' thrown, so callers only see False, Nothing or an early return. Option Compare Text makes the
' string = and <> tests here case-insensitive.
Option Compare Text

Imports dalteVio
Imports dalteVio.ModulApplSonstiges
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports System.Windows
Imports System.Web
Imports elteTra.ModulSystem
Imports elteTra.ModulDialoge
Imports elteTra.ModulHTTP
Imports dalteVio.ModulPasswords

Public Module ModulApplikationSonstiges

  ''' <summary> 
  ''' Öffnet eine temporäre Datenbank. 
  ''' </summary> 
  ''' <param name="tempApplikation">Die temporäre Datenbank. Wenn die Datenbank bereits geöffnet ist wird nichts gemacht.</param> 
  ''' <param name="frm">Das Fenster von wo die Funktion aufgerufen wird.</param> 
  ''' <param name="orgApplikation">Die aktuell geöffnete Applikation.</param> 
  ''' <param name="meldung">Der Text der als Meldung angezeigt werden soll falls beim Öffnen der Datenbank ein Fehler entsteht. Wenn nichts angegeben wird, wird eine Standardmeldung angezeigt.</param>
  ''' <returns>Gibt True zurück wenn die Aktion erfolgreich war.</returns>
  ''' <remarks>Die temporäre Datenbank wird zuerst in der Funktion doLoadTempApplikation geöffnet und ensprechend überprüft. 
  ''' Ist alles in der temporären Datenbank in Ordnung ist wird sie angezeigt ansonsten nicht.</remarks>  
  Public Function loadTempApplikation(ByRef tempApplikation As ClassApplikation, frm As Window, orgApplikation As ClassApplikation, unterOrdner As String, fortschritt As elteTra.ClassFortschritt, Optional meldung As String = "", Optional lizenzReadonly As Boolean? = Nothing) As Boolean
    ' Stays False on every early exit, so the caller gets True only when a database was already
    ' open or the new one passed both checks.
    Dim umerfolg As Boolean = False

    Try

      ' A database the caller already holds is accepted as it is, with no version check.
      If tempApplikation IsNot Nothing Then
        umerfolg = True
        Exit Try
      End If

      ' tempApplikation is ByRef, so the caller's variable receives the opened database, or
      ' Nothing when opening or login failed.
      tempApplikation = doLoadTempApplikation(frm, orgApplikation, unterOrdner, fortschritt)
      If tempApplikation Is Nothing Then

        If meldung = "" Then
          meldung = "Temporäre Datenbank kann nicht geöffnet werden. Führen Sie bitte Schritt 1 erneut aus."
        End If

        aBMsgBox(meldung)
        Exit Try
      End If


      ' A database that opened but whose object versions differ from the original is closed here.
      ' closeTempApplikation also sets the ByRef variable back to Nothing, so the caller is not
      ' left holding a closed database.
      If objektVersionenVergleichen(orgApplikation, tempApplikation) = False Then
        closeTempApplikation(tempApplikation)
        If meldung = "" Then
          meldung = "Temporäre Datenbank kann nicht geöffnet werden. Führen Sie bitte Schritt 1 erneut aus."
        End If
        aBMsgBox(meldung)
        Exit Try
      End If

      ' The nullable flag changes the license read-only state only when the caller passes a value;
      ' otherwise the opened database keeps its own state.
      If lizenzReadonly IsNot Nothing Then
        tempApplikation.actDatenordnerBenutzer.actLizenzReadOnly = lizenzReadonly
      End If
      umerfolg = True

    Catch ex As Exception
      showError(ex)

    End Try
    Return umerfolg
  End Function


  ''' <summary> 
  ''' Öffnet die temporäre Datenbank.
  ''' </summary> 
  ''' <param name="frm">Das Fenster von wo die Funktion aufgerufen wird.</param>
  ''' <param name="orgApplikation">Die aktuell geöffnete Applikation.</param>
  ''' <returns>Gibt die geöffnete Datenbank zurück oder Nothing, wenn sie nicht geöffnet werden konnte.</returns>
  Private Function doLoadTempApplikation(frm As Window, orgApplikation As ClassApplikation, unterOrdner As String, fortschritt As elteTra.ClassFortschritt) As ClassApplikation
    Dim tempApplikation As ClassApplikation = Nothing

    Try
      If fortschritt IsNot Nothing Then fortschritt.update(0, "Datenbank öffnen ...", 0)

      ' Builds a new path object from the original data folder and appends the subfolder, e.g.
      ' "C:\Daten" with unterOrdner "Temp" becomes "C:\Daten\Temp".
      Dim tempDatenOrdner = New elteTra.ClassDatenOrdnerPfad(orgApplikation.actDatenordnerPfad)
      tempDatenOrdner.actPfad &= "\" & unterOrdner

      Dim dbPwd As String
      ' Developers log in with a fixed password run through kennwortAnpassen. All other users
      ' reuse the password of their current session.
      If orgApplikation.actBenutzerIsEntwickler Then
        dbPwd = kennwortAnpassen("{database-password}")
      Else
        dbPwd = orgApplikation.actBenutzer.actKennwort
      End If

      Dim tempApp = openApplikation(tempDatenOrdner, , True, startUpdateTyp.keinUpdate, "", , , , , True)
      If tempApp Is Nothing Then Exit Try

      ' The login uses the original application's user name. On failure the already opened
      ' database is closed before Nothing is returned.
      If loginEx(tempApp, frm, orgApplikation.actBenutzer.actBenutzerName, dbPwd) = False Then
        closeApplikation(tempApp)
        Exit Try
      End If
      tempApplikation = tempApp

    Catch ex As Exception
      showError(ex)
    End Try
    Return tempApplikation
  End Function

  ''' <summary> 
  ''' Schließt die temporäre Datenbank. 
  ''' </summary> 
  ''' <param name="tempApplikation">Die temporäre Datenbank.</param>  
  Public Sub closeTempApplikation(ByRef tempApplikation As ClassApplikation)
    Try
      ' An already closed or never opened database is a no-op.
      If tempApplikation Is Nothing Then Exit Try

      closeApplikation(tempApplikation)
      tempApplikation = Nothing

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary> 
  ''' Ermöglicht einen Dialog zum Öffnen einer Datenbank.
  ''' </summary> 
  ''' <returns>Liefert den ausgewählten Pfad zurück.</returns>
  Public Function datenordnerAuswahl(Optional frm As Windows.Window = Nothing, Optional defaultOrdner As String = "") As String
    Dim strOrdner = ""

    Try
      strOrdner = getFolder(frm, "Datenordner auswählen", defaultOrdner)
    Catch ex As Exception
      showError(ex)
    End Try
    Return strOrdner
  End Function


  ''' <summary>
  ''' The numeric value is sent to the client as the startbefehl query parameter, e.g. ListeZeigen
  ''' becomes "&amp;startbefehl=1".
  ''' </summary>
  Public Enum TouchStartBefehl
    Kein = &H0
    ListeZeigen = &H1
    FormularBericht = &H2
    DatensatzAnzeigen = &H3
  End Enum

  Public Sub touchAufrufen(applikation As ClassApplikation, Optional autoLogin As Boolean = False, Optional startBefehl As TouchStartBefehl = TouchStartBefehl.Kein, Optional idObjekt As String = "", Optional idInstanz As String = "")
    Try
      Dim pfad = elteTra.ModulSystem.localPathToUNCPath(applikation.actDatenordnerPfad.actPfad)
      Dim benutzer As elteTra.ClassBenutzer = applikation.actDatenordnerBenutzer.actBenutzer
      Dim user As String, modPassword As String, url As String

      If applikation.actDatenordnerPfad.isRemote Then
        modPassword = applikation.actDatenordnerPfad.actModulKennwort
        ' The callback is set process-wide for the reachability probe and is reset to Nothing in
        ' the Finally block. Only certificates without policy errors pass.
        Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf zertifikatPrüfen

        url = "https://" & applikation.actDatenordnerPfad.actServerAddress & ":" & applikation.actDatenordnerPfad.actServerPort + 1 & "/"
        Dim request As Net.WebRequest = Net.WebRequest.Create(url)
        Try
          ' Any response counts as reachable. Only a WebException stops the launch with a message.
          request.GetResponse().Close()
        Catch ex As Net.WebException
          aBMsgBox("Die Verbindung mit brimeVex touch kann nicht aufgebaut werden! Stellen Sie sicher dass der Zugriff für brimeVex touch auf dem Service eingerichtet ist.", , , , False)
          Exit Sub
        End Try
      Else
        Dim touchService As Process()
        touchService = Process.GetProcessesByName("aBTouchServiceLokalFX")
        ' The service is searched under its normal name and under its .vshost name. It is started
        ' only when neither is running.
        If touchService.Count = 0 Then
          touchService = Process.GetProcessesByName("aBTouchServiceLokalFX.vshost")
        End If

        If touchService.Count = 0 Then
          '--- localhost...
          If urlAclSetzen("http://+:60001/") = False Then Exit Sub

          Dim args As String = "/data_path=" & pfad & " /sqlServer=" & applikation.actDatenordnerZugriff.actSqlAnmeldung.actServer
          If Debugger.IsAttached Then
            args &= " /webAppOrdner=D:\Entwicklung aB-Studio\Entwicklung Release\WebApp"
          End If
          Process.Start(InstallPfad & "\aBTouchServiceLokalFX.exe", args)
        End If

        url = "http://localhost:60001/"
        modPassword = "localhost"
      End If

      ' With autoLogin the service logs the user in first. Its reply, with surrounding double
      ' quotes trimmed, is used as the session ID in the aBMain.html URL. Without autoLogin, the
      ' user, data path and module password go on the query string and the user logs in on the
      ' page.
      If autoLogin Then
        user = webRequest(url & "ClassServerInterfaceWeb/loginUser?datenordnerName=" & Uri.EscapeDataString(pfad) & _
                          "&benutzer=" & Uri.EscapeDataString(benutzer.actBenutzerName) & _
                          "&kennwort=" & Uri.EscapeDataString(benutzer.actKennwort) & _
                          "&modulKennwort=" & Uri.EscapeDataString(modPassword) & _
                          "&IDDevice=" & elteTra.ModulSystem.newGUID() & _
                          "&emlAlsHtml=false", , , , True).Trim(ChrW(34))
        url &= "aBMain.html"
        url &= "?IDSession=" & user
      Else
        url &= "?schema=TouchServer"
        url &= "&user=" & Uri.EscapeDataString(benutzer.actBenutzerName)
        url &= "&data_path=" & Uri.EscapeDataString(pfad)
        url &= "&modulePassword=" & Uri.EscapeDataString(modPassword)

      End If

      ' Both branches already opened the query with "?", so further parameters are appended with
      ' "&".
      If startBefehl <> TouchStartBefehl.Kein Then url &= "&startbefehl=" & startBefehl

      If idObjekt <> "" Then url &= "&IDObjekt=" & idObjekt
      If idInstanz <> "" Then url &= "&IDInstanz=" & idInstanz

      ModulArchiv.openDokument(url)

    Catch ex As Exception
      showError(ex)
    Finally
      Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
    End Try
  End Sub

  Private Function zertifikatPrüfen(sender As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate,
                                    chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                    errors As System.Net.Security.SslPolicyErrors) As Boolean
    Return (errors = System.Net.Security.SslPolicyErrors.None)
  End Function

  Public Function urlAclSetzen(urlPräfix As String, Optional überschreiben As Boolean = False) As Boolean
    Dim erfolg As Boolean = False
    Try

      ' A prefix that is not yet reserved is added. An existing reservation is replaced only when
      ' überschreiben is True, and is otherwise left as it is.
      If checkUrlAcl(urlPräfix) = False Then
        setUrlAcl(urlPräfix)
      ElseIf überschreiben Then
        deleteUrlAcl(urlPräfix)
        setUrlAcl(urlPräfix)
      End If
      erfolg = True

    Catch ex As Exception
      showError(ex)
    End Try
    Return erfolg
  End Function

  Private Function checkUrlAcl(urlPräfix As String) As Boolean
    Dim result = netshBefehl("http show urlacl url=" & urlPräfix)

    ' Tests whether netsh's listing output contains the prefix text. String.Contains compares
    ' ordinally, so Option Compare Text does not apply here.
    checkUrlAcl = result.Contains(urlPräfix)
  End Function

  Private Sub setUrlAcl(urlPräfix As String)
    ' The SDDL grants Everyone (WD) generic execute on the prefix. Adding it runs netsh elevated.
    netshBefehl("http add urlacl url=" & urlPräfix & " sddl=D:(A;;GX;;;WD)", False, True)
  End Sub

  Private Sub deleteUrlAcl(urlPräfix As String)
    netshBefehl("http delete urlacl url=" & urlPräfix, False, True)
  End Sub

  Private Function netshBefehl(parameter As String, Optional fensterVerstecken As Boolean = True, Optional adminRechteHolen As Boolean = False) As String
    Dim result = ""

    Dim oProcess = New Process
    With oProcess.StartInfo
      .FileName = "netsh"
      .Arguments = parameter


      .ErrorDialog = True
      ' With runas the process is started through the shell for elevation, so its output cannot be
      ' redirected. Only the non-elevated path reads standard output.
      If adminRechteHolen = True Then
        .Verb = "runas"
      Else
        .UseShellExecute = False
        .RedirectStandardOutput = True
        .CreateNoWindow = fensterVerstecken
      End If
    End With
    oProcess.Start()
    oProcess.WaitForExit()

    If adminRechteHolen = False Then
      result = oProcess.StandardOutput.ReadToEnd
    End If

    ' A nonzero exit code is raised as an exception. The message is netsh's output, or the exit
    ' code when there is no output, as on the elevated path.
    If oProcess.ExitCode <> 0 Then
      If result = "" Then
        result = "Fehler bei der Ausführung von netsh: " & oProcess.ExitCode.ToString
      End If
      Throw New Exception(result)
    End If

    netshBefehl = result
  End Function

End Module
