Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio
Imports elteTra.ModulDatei
Imports elteTra.ModulString
Imports elteTra.ModulApplSonstigesServer
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulOptions
Imports elteTra.ModulDialoge
Imports elteTra.ModulDatenordner
Imports elteTra.ModulDatenordnerPfad
Imports dalteVio.ModulApplSonstiges
Imports dalteVio.ModulPasswords
Imports dalteVio.ModulVerzeichnisListe
Imports dalteVio.ModulControl

Public Module ModulDevelop
    ''' <summary>
    ''' Returns the opened application only when every step succeeds. No other instance may take
    ''' over, a data folder must be chosen, the program database must open and the application must
    ''' open. Login must pass, the user must hold the module right, and the module record must allow
    ''' the start. Every other path, including any exception shown by showError, returns Nothing.
    ''' fensterTitel is written only when IDModul is not 0.
    ''' </summary>
    Function initModul(ByVal IDModul As Integer, _
                    Optional ByVal dontUseLastDataPath As Boolean = False, _
                    Optional ByRef fensterTitel As String = "", _
                    Optional ByVal keineAPLizenzNotwendig As Boolean = False, _
                    Optional apIDZusatz As String = "", _
                    Optional remote As Boolean? = Nothing) As ClassApplikation
        Dim objPrg, applikation As ClassApplikation
        Dim iDatenordnerPfad As ClassDatenOrdnerPfad
        Dim modulBezeichnung, freischaltFeld As String
        Dim applikationRecord As ClassDbRecord = Nothing
        Dim Ordner As String
        Dim prozessListe() As Process
        Dim benutzerName As String = ""
        Dim benutzerKennwort As String = ""

        applikation = Nothing

        Try
            'Is the program already running?
            If Not CBoolX(getOption(getCmdLine, "dontCheckRunning")) Then
                ' The list includes the current process, so a count above 1 means at least one
                ' other process with the same name is running.
                prozessListe = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)

                If prozessListe.Count > 1 Then
                    For Each prozess As Process In prozessListe
                        If prozess.Id <> Process.GetCurrentProcess.Id Then
                            ' The first other instance that appAktivieren reports as activated
                            ' ends the call with Nothing, so the caller gets no application. If no
                            ' activation succeeds, the start continues.
                            If appAktivieren(prozess.Id) Then Exit Function
                        End If
                    Next
                End If
            End If

            'Start the program
            If dontUseLastDataPath Then
                ' With dontUseLastDataPath, a folder given on the command line is used first. Only
                ' when there is none is the user asked, either for remote connection data or for a
                ' local folder.
                iDatenordnerPfad = getDatenordnerCmdLine()

                If iDatenordnerPfad Is Nothing Then
                    'remote setzen
                    If Not remote.HasValue Then
                        ' A remote value passed by the caller takes precedence. Otherwise the
                        ' command-line option "remote" must equal "1".
                        remote = getOption(getCmdLine, "remote") = "1"
                    End If

                    If remote Then
                        ' The path object with empty and zero fields is handed to
                        ' FormularRemoteDaten, and this same object is used further on. That
                        ' happens only if the form ends with actErg True.
                        iDatenordnerPfad = New ClassDatenOrdnerPfad("", "0.0.0.0", 0, False, "", "", "", "", "")
                        Dim formular As New FormularRemoteDaten(iDatenordnerPfad)
                        openForm(formular, Nothing, True)

                        If Not formular.actErg Then Exit Function
                    Else
                        Ordner = datenordnerAuswahl(Nothing, "")
                        If Ordner = "" Then Exit Function

                        iDatenordnerPfad = New ClassDatenOrdnerPfad(Ordner)
                    End If
                End If
            Else
                iDatenordnerPfad = getStartDatenordner(Nothing)
                If iDatenordnerPfad Is Nothing Then Exit Function
            End If

            ' actProgrammDatenbank is module-level state shared with endModul. It stays open after
            ' a successful return and is closed here only on the failure paths below.
            actProgrammDatenbank = New ClassProgrammDatenbank("")

            If actProgrammDatenbank.open Then
                initTapi()

                Dim letztPfad = getCmdDataPath()
                ' Command-line user and password are taken only if the command-line data path
                ' equals the folder actually chosen. Otherwise both stay empty, which makes
                ' loginEx show the password form.
                If letztPfad <> "" And letztPfad = iDatenordnerPfad.actPfad Then
                    benutzerName = getOption(getCmdLine, "user")
                    benutzerKennwort = getOption(getCmdLine, "password")
                End If

                'Start Applikation
                objPrg = openApplikation(iDatenordnerPfad, "", True, , , "", keineAPLizenzNotwendig, "", "", True, apIDZusatz)

                'Login
                If Not objPrg Is Nothing Then
                    If loginEx(objPrg, Nothing, benutzerName, benutzerKennwort) Then           'Status-Ok, da keine Fehlermeldung

                        'Modulzugriffsrecht
                        If Not objPrg.getModulRecht(IDModul) Then
                            aBMsgBox("Sie besitzen nicht die notwendigen Zugriffsrechte, um dieses Modul zu öffnen!",,,, False)
                        Else
                            Dim modulOk As Boolean = True

                            'Modulbezeichnung/info
                            If IDModul <> 0 Then
                                ' The record is read by its numeric ID. A failed read only marks
                                ' the module as unusable, so the application is closed below.
                                If Not objPrg.loadSystemRecord(applikationRecord, "Additional_Modules", "name, licence_field, notRemoteOnFXII", "ID=" & IDModul, "", False) Then
                                    modulOk = False
                                Else
                                    modulBezeichnung = nzStr(applikationRecord.getValue("name", True))
                                    freischaltFeld = nzStr(applikationRecord.getValue("licence_field", True))

                                    ' Modules flagged notRemoteOnFXII are refused when the chosen
                                    ' folder is remote, even though login already succeeded.
                                    If CBool(applikationRecord.getValue("notRemoteOnFXII", True)) And iDatenordnerPfad.isRemote Then
                                        aBMsgBox("Dieses Modul darf nicht bei Remote-Zugriff geöffnet werden!",,,, False)
                                        modulOk = False
                                    Else
                                        fensterTitel = modulBezeichnung

                                        If Not objPrg.checkFreigeschaltet(freischaltFeld, False) Then
                                            ' Example: module name "Kasse" without an unlocked
                                            ' licence field gives the title "Kasse (Demo) - "
                                            ' followed by getInfo of the folder path.
                                            fensterTitel &= " (Demo)"
                                        End If

                                        fensterTitel &= " - " & iDatenordnerPfad.getInfo
                                    End If
                                End If
                            End If

                            If modulOk Then
                                applikation = objPrg
                                Return applikation
                            End If
                        End If
                    End If

                    ' Reached when login fails, the module right is missing or modulOk is False.
                    ' The application is closed here before the program database is closed below.
                    closeApplikation(objPrg)
                End If

                actProgrammDatenbank.close()
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return applikation
    End Function

    ''' <summary>
    ''' Counterpart to a successful initModul. It closes the application first and then the shared
    ''' program database, if one was created.
    ''' </summary>
    Sub endModul(ByVal applikation As ClassApplikation)
        Try
            closeApplikation(applikation)

            If Not actProgrammDatenbank Is Nothing Then
                actProgrammDatenbank.close()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the direct login succeeded or the password form was confirmed. It returns
    ''' False when the form was cancelled or an exception occurred.
    ''' </summary>
    Function loginEx(applikation As ClassApplikation, vaterFrm As Window, benutzerName As String, kennwort As String) As Boolean
        Dim formularPasswort As FormularPasswort
        Dim passwortClientTest As String
        Dim passwortClient As Boolean
        Dim benutzerVorhanden As Boolean

        Try
            passwortClientTest = kennwortAnpassen("{database-password}")
            ' A password equal to the adjusted fixed token skips both the form and benutzerLogin.
            ' Under Option Compare Text this StrComp ignores case.
            passwortClient = StrComp(kennwort, passwortClientTest) = 0

            ' The local holds the negation of applikation.benutzerVorhanden. When it is True, the
            ' form is shown unless the token password matched.
            benutzerVorhanden = Not applikation.benutzerVorhanden

            'Benutzername oder Passwort fehlt? oder gibt es keine Benutzer in der Applikation?
            If ((benutzerName = "" Or kennwort = "") Or benutzerVorhanden) And Not passwortClient Then

                If benutzerName = "" Then
                    ' With no user name given, the name stored in the local option System/User is
                    ' proposed in the form.
                    benutzerName = CStr(applikation.getLokalOption("System", "User", dbFeldTyp.typText, ""))
                End If

                'Abfrage Passwortformular: Cancel, dann Anwendung beenden
                If Not openPasswortFormular(vaterFrm, applikation, benutzerName) Then
                    Exit Function
                End If

            Else
                'Login versuchen
                If Not applikation.benutzerLogin(benutzerName, kennwort) Then
                    'Fehlermeldung und Abfrage Passwortformular: Cancel, dann Anwendung beenden
                    If Not openPasswortFormular(vaterFrm, applikation, benutzerName) Then
                        Exit Function
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows the password form modally and returns its actErg. An exception is shown and yields
    ''' False.
    ''' </summary>
    Private Function openPasswortFormular(vaterFrm As Window, applikation As ClassApplikation, benutzername As String) As Boolean
        Dim formularPasswort As FormularPasswort

        Try
            formularPasswort = New FormularPasswort(applikation, benutzername)
            openForm(formularPasswort, vaterFrm, True)

            Return formularPasswort.actErg
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False for non-administrators and shows a message unless inklMeldung is False. An
    ''' exception, for example while reading actBenutzer, also yields False.
    ''' </summary>
    Function checkAdmin(applikation As ClassApplikation, Optional inklMeldung As Boolean = True) As Boolean
        Try
            If Not applikation.actBenutzer.actIsAdmin Then
                If inklMeldung Then
                    aBMsgBox("Für diese Funktion werden Administrator-Rechte benötigt!")
                End If

                Exit Function
            End If

            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gibt true zurück, wenn der Anwender auf die Sicherheitsmeldung mit Ja (=Fortfahren) geantwortet hat.
    ''' </summary>
    ''' <param name="zusatzText">Zusatztex, der angehängt werden soll.</param>
    Function datensicherungsMeldung(Optional zusatzText As String = "") As Boolean
        Dim meldung As String

        Try
            meldung = "Stellen Sie unbedingt sicher, dass eine aktuelle externe DATENSICHERUNG vorliegt."

            ' Example: zusatzText "Alle Belege werden gelöscht." yields "...vorliegt. Alle Belege
            ' werden gelöscht. Fortfahren?".
            If zusatzText <> "" Then
                meldung &= " " & zusatzText
            End If

            meldung &= " Fortfahren?"

            ' Yes is the default button. Only the answer No returns False; any other result counts
            ' as continuing.
            If aBMsgBoxX(meldung, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxResult.Yes) = System.Windows.MessageBoxResult.No Then Exit Function

            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Prüft, ob aktueller Benutzer, das Tageskennwort kennt. Gibt bei Erfolg true zurück
    ''' </summary>
    ''' <param name="vaterFrm">Elternfenster des entstehenden Anmeldedialogs.</param>
    Function checkTagesKennwort(Optional vaterFrm As Window = Nothing) As Boolean
        ' Holds the accepted passwords and is also passed to aBPasswortBox as the list to check
        ' input against.
        Dim kennwörter As New Collection
        Try

            'Hinzufügen: Aktuelles tageskennwort
            kennwörter.Add(getTagesKennwort(Today))

            'Hinzufügen: Übergegebnes Passwort aus commandlinie
            Dim tagesKennwortZusatz = getOption(getCmdLine, "tageskennwort")
            If tagesKennwortZusatz <> "" Then
                ' StrComp follows Option Compare Text and ignores case, while Contains on the
                ' Object sequence uses default equality and is case-sensitive. A match with either
                ' returns True without any dialog.
                If StrComp(kennwortAnpassen("{database-password}"), tagesKennwortZusatz) = 0 Or kennwörter.Cast(Of Object)().Contains(tagesKennwortZusatz) Then
                    Return True
                End If
            End If

            ' Without a matching command-line value the user is asked, and the dialog's result is
            ' returned. Exceptions yield False.
            Return aBPasswortBox("Bitte geben Sie das Kennwort für den heutigen Tag ein", "Tages-Kennwort", vaterFrm, kennwörter)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Module
