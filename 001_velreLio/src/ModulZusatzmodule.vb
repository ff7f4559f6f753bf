Option Compare Text

Imports elteTra
Imports dalteVio
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatei
Imports elteTra.ModulMeldung
Imports elteTra.ModulString
Imports elteTra.ModulSystem
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatenordner
Imports elteTra.ModulDatenordnerPfad

Public Module ModulZusatzmodule
    ''' <summary>
    ''' Builds the start command for an additional module. The ByRef outputs come from its
    ''' additional_modules record, datei becomes a full path and para the argument line. Returns
    ''' False when the record cannot be loaded, the file is missing or an exception occurs. Outputs
    ''' already assigned by then keep their values.
    ''' </summary>
    Function getModulBefehl(ByVal programmOrdner As String, ByVal IDModul As Integer, ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord, _
                            ByVal neuAnmeldung As Boolean, _
                            ByRef info As String, _
                            ByRef exclusiv As Boolean, _
                            ByRef datei As String, _
                            ByRef para As String, _
                            ByRef nurAdmin As Boolean, _
                            ByRef flagInterface As Boolean, _
                            ByRef flagNotRemote As Boolean, _
                            ByRef automatischSchließen As Boolean, _
                            ByRef eventApplikationBenötigt As Boolean, _
                            Optional datenpfadFallsApplikationLeer As String = "") As Boolean
        Dim applikationRecord As ClassDbRecord = Nothing
        Dim applIDApplikation, objektID, instanzID, adresseID, freischaltFeld As String
        Dim istAdmin, runAsAdmin As Boolean
        Dim serverAdresse, windowsDomäne, windowsBenutzer, windowsKennwort, benutzerName, benutzerPasswort, modulPasswort, demoMailAdresse, datenpfad As String
        Dim kundenNummer, seriennummer, istModulVerfügbar As String
        Dim serverPort As Integer
        Dim typDatenordnerPfad As typDatenordnerpfad

        benutzerName = ""
        benutzerPasswort = ""
        istAdmin = False

        Try
            'Datei-Record
            Dim recordString = "name,fileFX,licence_field,exclusive,parameters,admin_right_required,notRemoteOnFXII,useInterfaceOnFXII,use_interface,run_as_admin,auto_close,eventApplikationBenötigt"
            ' The ID is passed as text and matched in the ID column. The field list names every
            ' column read below.
            If Not actProgrammDatenbank.actPrgDbInterface.loadRecord(applikationRecord, "additional_modules", nzStr(IDModul), recordString, "ID", dbFeldTyp.typText, True) Then Exit Function
            If applikationRecord Is Nothing Then Exit Function

            datei = nzStr(applikationRecord.getValue("fileFX", True))
            info = nzStr(applikationRecord.getValue("name", True))

            freischaltFeld = nzStr(applikationRecord.getValue("licence_field", True))

            exclusiv = applikationRecord.getValue("exclusive", True)
            para = nzStr(applikationRecord.getValue("parameters", True))
            nurAdmin = CBool(applikationRecord.getValue("admin_right_required", True))
            ' The interface flag is set when either of the two interface columns is true.
            flagInterface = CBool(applikationRecord.getValue("use_interface", True)) Or CBool(applikationRecord.getValue("useInterfaceOnFXII", True))
            flagNotRemote = CBool(applikationRecord.getValue("notRemoteOnFXII", True))

            runAsAdmin = applikationRecord.getValue("run_as_admin", True)
            automatischSchließen = CBool(applikationRecord.getValue("auto_close", True))
            eventApplikationBenötigt = CBool(applikationRecord.getValue("eventApplikationBenötigt", True))
            ' datei from the record is relative to programmOrdner. For example, folder "C:\Prg"
            ' and "modul.exe" give "C:\Prg\modul.exe".
            datei = programmOrdner & "\" & datei

            If Not existDatei(datei) Then
                aBMsgBox("Modul-Datei {Info1} nicht gefunden", datei)
                Exit Function
            End If

            ' Placeholders are replaced only when the record has parameters. An empty parameter
            ' string gets only the fixed switches appended below.
            If para <> "" Then
                Dim datenordnerPfad As ClassDatenOrdnerPfad
                ' Without an application every placeholder value is empty, zero or False. The
                ' exceptions are the data path, taken from datenpfadFallsApplikationLeer, and the
                ' folder type, which is local.
                If applikationUI Is Nothing Then
                    applIDApplikation = ""
                    datenpfad = datenpfadFallsApplikationLeer       'Kann leer sein!
                    benutzerName = ""
                    benutzerPasswort = ""
                    istAdmin = False
                    istModulVerfügbar = "0"
                    serverAdresse = ""
                    serverPort = 0
                    windowsDomäne = ""
                    windowsBenutzer = ""
                    windowsKennwort = ""
                    modulPasswort = ""
                    demoMailAdresse = ""
                    kundenNummer = ""
                    seriennummer = ""
                    typDatenordnerPfad = typDatenordnerpfad.datenpfadLokal
                Else
                    datenordnerPfad = applikationUI.actApplikation.actDatenordnerPfad
                    applIDApplikation = applikationUI.actApplikation.actApplIDApplikation
                    datenpfad = datenordnerPfad.actPfad
                    ' On neuAnmeldung the user name and password stay empty and the admin flag
                    ' stays False, so none of them reach the parameters.
                    If Not neuAnmeldung Then
                        benutzerName = applikationUI.actApplikation.actBenutzer.actBenutzerName
                        benutzerPasswort = applikationUI.actApplikation.actBenutzer.actKennwort
                        istAdmin = applikationUI.actApplikation.actBenutzer.actIsAdmin
                    End If
                    ' Set to "1" when the application reports the module's licence field as
                    ' present, else "0". It fills {is_original}.
                    istModulVerfügbar = CStr(IIf(applikationUI.actApplikation.existiertModul(freischaltFeld), "1", "0"))
                    serverAdresse = datenordnerPfad.actServerAddress
                    serverPort = datenordnerPfad.actServerPort
                    windowsDomäne = datenordnerPfad.actWindowsDomäne
                    windowsBenutzer = datenordnerPfad.actWindowsBenutzer
                    windowsKennwort = datenordnerPfad.actWindowsKennwort
                    modulPasswort = datenordnerPfad.actModulKennwort
                    demoMailAdresse = datenordnerPfad.actDemoMailadresse
                    kundenNummer = applikationUI.actApplikation.actLizenzKundennummer
                    seriennummer = applikationUI.actApplikation.actLizenzSeriennummer
                    typDatenordnerPfad = datenordnerPfad.actTyp
                End If

                If zeile Is Nothing Then
                    objektID = ""
                    instanzID = ""
                    adresseID = ""
                Else
                    objektID = zeile.actDefinition.actIDObjekt
                    instanzID = zeile.actIDInstanz
                    adresseID = zeile.getAdresse
                End If

                ' For a module run as administrator, a local data path is converted to a UNC path
                ' before it is inserted.
                If typDatenordnerPfad = typDatenordnerpfad.datenpfadLokal And runAsAdmin Then
                    datenpfad = localPathToUNCPath(datenpfad)
                End If

                ' The folder type is inserted as its integer enum value.
                para = textErsetzen(para, "{datenordnerTyp}", CInt(typDatenordnerPfad))
                para = textErsetzen(para, "{program_path}", programmOrdner)
                para = textErsetzen(para, "{IDapplication}", applIDApplikation)
                para = textErsetzen(para, "{data_path}", datenpfad)
                ' {user} and {user_name} both receive the same user name.
                para = textErsetzen(para, "{user}", benutzerName)
                para = textErsetzen(para, "{password}", benutzerPasswort)
                para = textErsetzen(para, "{IDobject}", objektID)
                para = textErsetzen(para, "{IDinstance}", instanzID)
                ' CStr of a Boolean writes "True" or "False".
                para = textErsetzen(para, "{is_admin}", CStr(istAdmin))
                para = textErsetzen(para, "{IDaddress}", adresseID)
                para = textErsetzen(para, "{user_name}", benutzerName)
                para = textErsetzen(para, "{is_original}", istModulVerfügbar)

                para = textErsetzen(para, "{ServerAddress}", serverAdresse)
                para = textErsetzen(para, "{ServerPort}", CStr(serverPort))

                para = textErsetzen(para, "{ServerDomain}", windowsDomäne)
                para = textErsetzen(para, "{ServerUser}", windowsBenutzer)
                para = textErsetzen(para, "{ServerPassword}", windowsKennwort)
                para = textErsetzen(para, "{ModulePassword}", modulPasswort)

                para = textErsetzen(para, "{DemoMail}", demoMailAdresse)

                para = textErsetzen(para, "{kundennummer}", kundenNummer)
                para = textErsetzen(para, "{seriennummer}", seriennummer)
            End If

            If para <> "" Then
                para &= " "
            End If

            ' Example: para "/x" and IDModul 7 give "/x /IDModul=7 /ExeName=aBMainFX.exe". With an
            ' empty para the leading space is omitted.
            para &= "/IDModul=" & IDModul & " /ExeName=aBMainFX.exe"

            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Module
