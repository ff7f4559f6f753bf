' Holds the access data for one data folder, which is a local path, a remote full-version server
' with port and credentials, or a demo folder derived from a mail address; actTyp decides which of
' the other fields matter. Instances come from one of the typed constructors or are filled from
' stored settings. The same keys are written and read in two pairs: savePara/loadPara work on a
' ClassParameter section, and save/load work on application options with a key suffix. isEqual,
' getKey, getInfo and getStartOptionen each switch on actTyp to compare, identify, label or pass
' on a folder. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text
Public Class ClassDatenOrdnerPfad
    ''' <summary>
    ''' Decides which fields are meaningful; isEqual, getKey, getInfo, savePara and save all branch
    ''' on it, and types they do not list (unbekannt and the two lokaler... values) get False, an
    ''' empty string or only the generic keys.
    ''' </summary>
    Public actTyp As ModulDatenordnerPfad.typDatenordnerpfad ' verwendeter Typ des Datenordnerpfads
    Public actInfo As String '  Datenordner-Info, falls nicht gleich wie Datenbankpfad
    '
    Public actPfad As String ' Pfad des Datenordners, falls nicht gleich wie Datenbankpfad
    Public actServerAddress As String ' Adresse des alternativen Servers
    Public actServerPort As Integer ' Port des alternativen Servers
    Public actFlagHttp As Boolean ' Flag, ob auf dem ServerPort statt ABO-Protokoll Anfragen im HTTP - Format kommen
    ''' <summary>
    ''' Only used for the remote full version; save stores it only when the general option
    ''' SaveRemotePasswords is set.
    ''' </summary>
    Public actModulKennwort As String
    Public actWindowsBenutzer As String
    Public actWindowsKennwort As String ' zusätzlich zum ModulKennwort angeforderte IIS-Authentifizierung
    Public actWindowsDomäne As String ' Domäne zur Windows-Authentifizierung
    '
    Public actDemoMailadresse As String
    '
#Region "Kopieren, Checken"
    ''' <summary>
    ''' Leaves every field at its default (strings Nothing, port 0, actTyp unbekannt), so that
    ''' loadPara or load can fill the instance afterwards.
    ''' </summary>
    Public Sub New() 'Falls kein Standardkonstrukt generiert wird
    End Sub

    ''' <summary>
    ''' Local folder: only actPfad carries data; the server fields are set to empty strings or 0, so
    ''' getStartOptionen skips them.
    ''' </summary>
    Public Sub New(ByVal datenpfad As String) ' Konstuktor für lokale Datenordner
        Try
            actTyp = typDatenordnerpfad.datenpfadLokal
            actInfo = ""
            '
            actPfad = datenpfad
            actServerAddress = ""
            actServerPort = 0
            actFlagHttp = False
            actModulKennwort = ""
            actWindowsBenutzer = ""
            actWindowsKennwort = ""
            actWindowsDomäne = ""
            '
            actDemoMailadresse = ""
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Remote full version: stores every argument unchanged and clears the demo mail address, so
    ''' getStartOptionen emits no ServerDemoMail option.
    ''' </summary>
    Public Sub New(ByVal datenpfad As String, _
                   ByVal serverAddress As String, ByVal serverPort As Integer, ByVal flagHttp As Boolean, ByVal modulKennwort As String, _
                   ByVal benutzer As String, ByVal kennwort As String, ByVal domäne As String, ByVal info As String) ' Konstruktor für Remote-Datenbank
        Try
            actTyp = typDatenordnerpfad.vollversionRemote
            actInfo = info
            '
            actPfad = datenpfad
            actServerAddress = serverAddress
            actServerPort = serverPort
            actFlagHttp = flagHttp
            actModulKennwort = modulKennwort
            actWindowsBenutzer = benutzer
            actWindowsKennwort = kennwort
            actWindowsDomäne = domäne
            '
            actDemoMailadresse = ""
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Demo: actPfad is not passed in but derived from the mail address through
    ''' getDemoDatenordnerPfad, so two instances with the same address get the same folder path.
    ''' </summary>
    Public Sub New(ByVal info As String, ByVal demoMailadresse As String) ' Konstruktor für einen ClassDatenstand, zu dem eine Demoversion k¨önnte verbunden werden
        Try
            actTyp = typDatenordnerpfad.demoRemote
            actInfo = info
            '
            actPfad = getDemoDatenordnerPfad(demoMailadresse)
            actServerAddress = ""
            actServerPort = 0
            actFlagHttp = False
            actModulKennwort = ""
            actWindowsBenutzer = ""
            actWindowsKennwort = ""
            actWindowsDomäne = ""
            '
            actDemoMailadresse = demoMailadresse
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each field one by one; all are value types or strings, so the copy shares no mutable
    ''' state with kopieVon. A Nothing argument fails on the first read, is reported through
    ''' showError, and leaves every field at its default.
    ''' </summary>
    Public Sub New(ByVal kopieVon As ClassDatenOrdnerPfad)
        Try
            actTyp = kopieVon.actTyp
            actInfo = kopieVon.actInfo
            '
            actPfad = kopieVon.actPfad
            actServerAddress = kopieVon.actServerAddress
            actServerPort = kopieVon.actServerPort
            actFlagHttp = kopieVon.actFlagHttp
            actModulKennwort = kopieVon.actModulKennwort
            actWindowsBenutzer = kopieVon.actWindowsBenutzer
            actWindowsKennwort = kopieVon.actWindowsKennwort
            actWindowsDomäne = kopieVon.actWindowsDomäne
            '
            actDemoMailadresse = kopieVon.actDemoMailadresse
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Two folders are equal only when their types match; each type then compares only its
    ''' identifying fields. For example, two remote entries with the same path, address and port are
    ''' equal even if their credentials, Http flag or info differ. Paths and mail addresses compare
    ''' case-insensitively because of Option Compare Text. Unknown types and a Nothing argument
    ''' yield False, the latter after the exception is reported.
    ''' </summary>
    Public Function isEqual(ByVal datenordner As ClassDatenOrdnerPfad) As Boolean
        isEqual = False
        Try
            If actTyp = datenordner.actTyp Then
                Select Case actTyp
                    Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal
                        isEqual = (actPfad = datenordner.actPfad)

                    Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                        isEqual = (actPfad = datenordner.actPfad) And (actServerAddress = datenordner.actServerAddress) And (actServerPort = datenordner.actServerPort)

                    Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                        isEqual = (actDemoMailadresse = datenordner.actDemoMailadresse)

                    Case Else
                        'unbekannt, Ausgangsposition
                        Exit Function
                End Select
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds an identifying string from the same fields isEqual compares. Server "srv", port 8080
    ''' and path "Daten" give "srv/8080/Daten"; local folders use the path and demo folders the mail
    ''' address. Other types return an empty string.
    ''' </summary>
    Public Function getKey() As String
        getKey = ""
        Try
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal
                    getKey = actPfad

                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    getKey = actServerAddress & "/" & actServerPort & "/" & actPfad

                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    getKey = actDemoMailadresse
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' True for both remote variants; local and all other types count as not remote.
    ''' </summary>
    Public Function isRemote() As Boolean
        isRemote = actTyp = typDatenordnerpfad.demoRemote Or actTyp = typDatenordnerpfad.vollversionRemote
    End Function

    ''' <summary>
    ''' Display text: a remote entry without info, with path "Daten" on server "srv" and port 8080,
    ''' shows "Daten (srv:8080)", and a demo entry without info shows "Online-Demo". The test
    ''' actInfo = "" is also true when actInfo is Nothing, as after the parameterless constructor.
    ''' </summary>
    Public Function getInfo() As String
        getInfo = ""
        Try
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal
                    getInfo = actPfad

                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    getInfo = If(actInfo = "", actPfad, actInfo) & " (" & actServerAddress & ":" & actServerPort & ")"

                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    getInfo = If(actInfo = "", "Online-Demo", actInfo)
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Writes this entry as parameter text into datei under section Zugangsdaten, with passwords
    ''' left unconverted. ModulDatenordnerPfad.loadDatenordnerPfad reads the same section with the
    ''' same setting, so the two must stay in step. Returns the result of ModulDatei.saveText, or
    ''' False after a reported exception.
    ''' </summary>
    Public Function saveDatenordnerPfad(ByVal datei As String) As Boolean
        Dim para As New ClassParameter("", "")
        saveDatenordnerPfad = False
        Try
            savePara(para, "Zugangsdaten", False)
            'Demoversion-Relevant
            saveDatenordnerPfad = ModulDatei.saveText(datei, para.getParaString, True)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
#End Region
#Region "Laden für clsZugangsdaten, und für {clsDatenband über:          clsUser,          clsBenutzergruppe}"
    ''' <summary>
    ''' Always writes Path, DatenordnerInfo and DatenordnerTyp (the enum as its integer), then only
    ''' the keys of the current type. konvertPasswords decides whether both passwords pass through
    ''' ModulString.konvertString before being written; loadPara applies the same conversion on read
    ''' when it is given the same flag.
    ''' </summary>
    Public Sub savePara(ByVal para As ClassParameter, ByVal abschnitt As String, ByVal konvertPasswords As Boolean)
        Try
            'allgemein
            para.setPara(abschnitt, "Path", ModulDatentypen.dbFeldTyp.typText, actPfad)
            para.setPara(abschnitt, "DatenordnerInfo", ModulDatentypen.dbFeldTyp.typText, actInfo)
            para.setPara(abschnitt, "DatenordnerTyp", ModulDatentypen.dbFeldTyp.typGanzeZahl, actTyp)
            'abhängig vom Typ
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    para.setPara(abschnitt, "ServerAddress", ModulDatentypen.dbFeldTyp.typText, actServerAddress)
                    para.setPara(abschnitt, "ServerPort", ModulDatentypen.dbFeldTyp.typGanzeZahl, actServerPort)
                    para.setPara(abschnitt, "Http", ModulDatentypen.dbFeldTyp.typJaNein, actFlagHttp)
                    para.setPara(abschnitt, "ServerUser", ModulDatentypen.dbFeldTyp.typText, actWindowsBenutzer)
                    para.setPara(abschnitt, "ServerDomain", ModulDatentypen.dbFeldTyp.typText, actWindowsDomäne)
                    Dim windowsKennwortAktuell As String
                    Dim modulKennwortAktuell As String
                    If konvertPasswords Then
                        windowsKennwortAktuell = ModulString.konvertString(actWindowsKennwort)
                        modulKennwortAktuell = ModulString.konvertString(actModulKennwort)
                    Else
                        windowsKennwortAktuell = actWindowsKennwort
                        modulKennwortAktuell = actModulKennwort
                    End If
                    para.setPara(abschnitt, "ServerPassword", ModulDatentypen.dbFeldTyp.typText, windowsKennwortAktuell)
                    para.setPara(abschnitt, "ModulePassword", ModulDatentypen.dbFeldTyp.typText, modulKennwortAktuell)
                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    para.setPara(abschnitt, "ServerDemoMail", ModulDatentypen.dbFeldTyp.typText, actDemoMailadresse)
                Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal 'Kein Handlung nötig, Adressdaten sind im actPfad
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the keys written by savePara; missing text keys fall back to the "" default given to
    ''' getPara. Fields that belong to other types are not touched, so they keep whatever the
    ''' instance held before.
    ''' </summary>
    Public Sub loadPara(ByVal para As ClassParameter, ByVal abschnitt As String, ByVal konvertPasswords As Boolean, ByVal flagRemote As Boolean)
        Try
            'allgemein
            actPfad = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "Path", ModulDatentypen.dbFeldTyp.typText, ""))
            actInfo = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "DatenordnerInfo", ModulDatentypen.dbFeldTyp.typText, ""))
            ' Must be read before the Select below, because the type decides which further keys
            ' are looked up; when the key is absent it becomes unbekannt and only path and info
            ' are set.
            actTyp = para.getPara(abschnitt, "DatenordnerTyp", ModulDatentypen.dbFeldTyp.typGanzeZahl, ModulDatenordnerPfad.typDatenordnerpfad.unbekannt)
            'abhängig vom Typ
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    actServerAddress = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ServerAddress", ModulDatentypen.dbFeldTyp.typText, ""))
                    actServerPort = ModulDatentypenSystem.nzInt(para.getPara(abschnitt, "ServerPort", ModulDatentypen.dbFeldTyp.typGanzeZahl, 0))
                    actFlagHttp = para.getPara(abschnitt, "Http", ModulDatentypen.dbFeldTyp.typJaNein, False)
                    actWindowsBenutzer = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ServerUser", ModulDatentypen.dbFeldTyp.typText, ""))
                    actWindowsDomäne = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ServerDomain", ModulDatentypen.dbFeldTyp.typText, ""))
                    actWindowsKennwort = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ServerPassword", ModulDatentypen.dbFeldTyp.typText, ""))
                    actModulKennwort = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ModulePassword", ModulDatentypen.dbFeldTyp.typText, ""))
                    ' Applied after reading, as the counterpart to the conversion savePara
                    ' performs before writing when its flag is set.
                    If konvertPasswords Then
                        actWindowsKennwort = ModulString.konvertString(actWindowsKennwort)
                        actModulKennwort = ModulString.konvertString(actModulKennwort)
                    End If
                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    actDemoMailadresse = ModulDatentypenSystem.nzStr(para.getPara(abschnitt, "ServerDemoMail", ModulDatentypen.dbFeldTyp.typText, ""))
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds command-line style options; every value except path and type is added only when it is
    ''' non-empty or non-zero, and passwords go out in their stored form. A local folder C:\Daten
    ''' gives "/data_path=C:\Daten /DatenordnerTyp=1", since concatenating the enum yields its
    ''' number. The data_path part is assigned before the Try, so it survives an exception in the
    ''' later steps.
    ''' </summary>
    Public Function getStartOptionen() As String
        getStartOptionen = "/data_path=" & actPfad
        Try
            getStartOptionen = getStartOptionen & " /DatenordnerTyp=" & actTyp
            If actInfo <> "" Then getStartOptionen = getStartOptionen & " /DatenordnerInfo=" & actInfo
            If actServerAddress <> "" Then getStartOptionen = getStartOptionen & " /ServerAddress=" & actServerAddress
            If actServerPort <> 0 Then getStartOptionen = getStartOptionen & " /ServerPort=" & actServerPort
            If actFlagHttp Then getStartOptionen = getStartOptionen & " /ServerPortHttp=1"
            If actModulKennwort <> "" Then getStartOptionen = getStartOptionen & " /ModulePassword=" & actModulKennwort
            If actWindowsBenutzer <> "" Then getStartOptionen = getStartOptionen & " /ServerUser=" & actWindowsBenutzer
            If actWindowsKennwort <> "" Then getStartOptionen = getStartOptionen & " /ServerPassword=" & actWindowsKennwort
            If actWindowsDomäne <> "" Then getStartOptionen = getStartOptionen & " /ServerDomain=" & actWindowsDomäne
            If actDemoMailadresse <> "" Then getStartOptionen = getStartOptionen & " /ServerDemoMail=" & actDemoMailadresse
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
#End Region
#Region "Registrierung lokaler Datenbänke"
    ''' <summary>
    ''' Stores the entry in application options; zusatz is appended to every key so that several
    ''' folders can share one section, e.g. zusatz "2" gives Path2, DatenordnerTyp2 and so on. Keys
    ''' of the other remote type are deleted, so a slot that switches between remote and demo keeps
    ''' no stale values.
    ''' </summary>
    Public Sub save(ByVal reg As ClassApplOptions, ByVal abschnitt As String, ByVal zusatz As String)
        Try
            'allgemein
            reg.setOption(abschnitt, "Path" & zusatz, ModulDatentypen.dbFeldTyp.typText, actPfad)
            reg.setOption(abschnitt, "DatenordnerInfo" & zusatz, ModulDatentypen.dbFeldTyp.typText, actInfo)
            reg.setOption(abschnitt, "DatenordnerTyp" & zusatz, ModulDatentypen.dbFeldTyp.typGanzeZahl, actTyp)
            'abhängig vom Typ
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    reg.setOption(abschnitt, "ServerAddress" & zusatz, ModulDatentypen.dbFeldTyp.typText, actServerAddress)
                    reg.setOption(abschnitt, "ServerPort" & zusatz, ModulDatentypen.dbFeldTyp.typGanzeZahl, actServerPort)
                    reg.setOption(abschnitt, "Http" & zusatz, ModulDatentypen.dbFeldTyp.typJaNein, actFlagHttp)
                    reg.setOption(abschnitt, "ServerUser" & zusatz, ModulDatentypen.dbFeldTyp.typText, actWindowsBenutzer)
                    reg.setOption(abschnitt, "ServerDomain" & zusatz, ModulDatentypen.dbFeldTyp.typText, actWindowsDomäne)
                    Dim windowsKennwortAktuell As String
                    Dim modulKennwortAktuell As String
                    ' Passwords are written only when the general option
                    ' System/SaveRemotePasswords is set; otherwise empty strings replace any
                    ' passwords stored earlier under these keys.
                    If ModulSystem.actOptionsAllgemein.getOption("System", "SaveRemotePasswords", ModulDatentypen.dbFeldTyp.typJaNein, False) Then
                        'entsprechende Einstellung besagt, dass die Passwörter gespeichert werden dürfen
                        windowsKennwortAktuell = ModulString.konvertString(actWindowsKennwort)
                        modulKennwortAktuell = ModulString.konvertString(actModulKennwort)
                    Else
                        windowsKennwortAktuell = ""
                        modulKennwortAktuell = ""
                    End If
                    reg.setOption(abschnitt, "ServerPassword" & zusatz, ModulDatentypen.dbFeldTyp.typText, windowsKennwortAktuell)
                    reg.setOption(abschnitt, "ModulePassword" & zusatz, ModulDatentypen.dbFeldTyp.typText, modulKennwortAktuell)
                    reg.delOption(abschnitt, "ServerDemoMail" & zusatz)
                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    reg.setOption(abschnitt, "ServerDemoMail" & zusatz, ModulDatentypen.dbFeldTyp.typText, actDemoMailadresse)
                    reg.delOption(abschnitt, "ServerAddress" & zusatz)
                    reg.delOption(abschnitt, "ServerPort" & zusatz)
                    reg.delOption(abschnitt, "Http" & zusatz)
                    reg.delOption(abschnitt, "ServerUser" & zusatz)
                    reg.delOption(abschnitt, "ServerDomain" & zusatz)
                    reg.delOption(abschnitt, "ServerPassword" & zusatz)
                    reg.delOption(abschnitt, "ModulePassword" & zusatz)
                ' Keys left over from an earlier remote entry in this slot stay stored, but load
                ' ignores them because it reads type-specific keys only for the stored type.
                Case ModulDatenordnerPfad.typDatenordnerpfad.datenpfadLokal 'Kein Handlung nötig, Adressdaten sind im actPfad
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart to save and must use the same zusatz. It reads the type first because the type
    ''' selects which further keys are read. Fields of other types keep their previous values.
    ''' </summary>
    Public Sub load(ByVal reg As ClassApplOptions, ByVal abschnitt As String, ByVal zusatz As String, ByVal flagRemote As Boolean)
        Try
            'allgemein
            actTyp = reg.getOption(abschnitt, "DatenordnerTyp" & zusatz, ModulDatentypen.dbFeldTyp.typGanzeZahl, ModulDatenordnerPfad.typDatenordnerpfad.unbekannt, False)
            actPfad = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "Path" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
            actInfo = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "DatenordnerInfo" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
            'abhängig vom Typ
            Select Case actTyp
                Case ModulDatenordnerPfad.typDatenordnerpfad.vollversionRemote
                    actServerAddress = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ServerAddress" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
                    actServerPort = ModulDatentypenSystem.nzInt(reg.getOption(abschnitt, "ServerPort" & zusatz, ModulDatentypen.dbFeldTyp.typGanzeZahl, 0, False))
                    actFlagHttp = reg.getOption(abschnitt, "Http" & zusatz, ModulDatentypen.dbFeldTyp.typJaNein, False, False)
                    actWindowsBenutzer = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ServerUser" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
                    actWindowsDomäne = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ServerDomain" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
                    ' Both passwords always pass through konvertString on read, matching save,
                    ' which converts them before writing whenever it writes them.
                    actWindowsKennwort = ModulString.konvertString(ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ServerPassword" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False)))
                    actModulKennwort = ModulString.konvertString(ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ModulePassword" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False)))
                Case ModulDatenordnerPfad.typDatenordnerpfad.demoRemote
                    actDemoMailadresse = ModulDatentypenSystem.nzStr(reg.getOption(abschnitt, "ServerDemoMail" & zusatz, ModulDatentypen.dbFeldTyp.typText, "", False))
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
#End Region
End Class
