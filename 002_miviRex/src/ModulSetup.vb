Option Compare Text

Imports System.configuration
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports dalteVio
Imports dalteVio.ModulPasswords
Imports dalteVio.ModulTelefon
Imports dalteVio.ModulApplikationExt
Imports dalteVio.ModulSystemEx
Imports dalteVio.ModulThread
Imports dalteVio.ClassThread
Imports elteTra
Imports elteTra.ModulApplikation
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatei
Imports elteTra.ModulDatenbank
Imports elteTra.ModulDbVerbindungen
Imports elteTra.ClassDbRecord
Imports elteTra.ClassDbRecordList
Imports elteTra.ClassDatenbank
Imports elteTra.ClassOleDbDatenbank
Imports elteTra.ClassSqlDatenbank
Imports elteTra.ClassRecordset
Imports elteTra.ModulDatenordnerPfad
Imports elteTra.ModulDatenordnerAllgemein
Imports elteTra.ModulEMail
Imports elteTra.ClassAdo
Imports elteTra.ModulWebApplication
Imports elteTra.ModulCmd
Imports elteTra.ModulHTTP
Imports elteTra.ModulMeldung
Imports elteTra.ModulOptions
Imports elteTra.ModulSecurity
Imports elteTra.ClassSecurityUser
Imports elteTra.ModulServiceData
Imports elteTra.ModulSos
Imports elteTra.ModulSql
Imports elteTra.ModulString
Imports elteTra.ModulWindowsTask
Imports elteTra.ModulLog
Imports elteTra.ModulClassLog
Imports elteTra.ClassFortschritt
Imports elteTra.ModulSystem
Imports elteTra.ModulVerzeichnis
Imports elteTra.ModulZip
Imports System.Management
Imports System.ServiceProcess
Imports System.Windows.MessageBoxButton
Imports System.Windows.MessageBoxResult
Imports System.Windows.MessageBoxImage
Imports elteTra.ClassLizenz
Imports System.Globalization.CultureInfo
Imports System.Math

''' <summary>
''' Wird durch das Update-Programm aufgerufen. 
''' Gleiche Module existieren bei miviRex + aBSetupWebFX.
''' </summary>
Module ModulSetup

    ''' <summary>
    ''' Chosen separately for program files and for data files; markArchives turns it into which
    ''' archives get marked, and checkPfade into which folder checks apply. installNew marks every
    ''' matching archive, installUpdate marks only missing or changed ones, and keineAktion marks
    ''' none.
    ''' </summary>
    Public Enum installTyp
        installNew = 0
        installUpdate = 1
        keineAktion = 2
    End Enum

    ''' <summary>
    ''' Holds the values of the Archives.file_type column. installArchives uses them to choose the
    ''' zip source subfolder and the staging folder, and types 3 and 5 are unpacked only when the
    ''' target file does not yet exist in the data folder.
    ''' </summary>
    Public Enum dateiTyp ' aus ClassMdbGenerator
        dateiProgramm = 1
        dateiVorlage = 2
        dateiDatenbankx = 3 ' brimeVex-Datenbanken aB-Log-Database.mdb, xy-Corporation-Fakt.mdb, xy-Corporation-Payroll.mdb
        dateiDatenbankVorlage = 4 'brimeVex-Datenbankvorlagen aB-Log-Database.mdbx, xy-Corporation-Fakt.mdbx, xy-Corporation-Payroll.mdbx
        dateiInitVorlage = 5 ' aBProtocolInit.mdbx
    End Enum

    Public Enum typSqlInstallation
        sql2008 = 2
        sql2012 = 3
        ssms2012 = 4
    End Enum

    ''' <summary>
    ''' Subfolder names appended to the caller's source folder in installArchives, using the
    ''' separator the caller passes in.
    ''' </summary>
    Public Const ProgramZipOrdner = "ProgramZipFiles"
    Public Const DataZipOrdner = "DataZipFiles"
    Public Const DrittanbieterOrdner = "Drittanbieter-Komponenten"
    Public Const gTriennung = "\"
    Public Const gDemoAccessMDBFile = "Prov.mdb" ' Demo-Daten im Access-Format (siehe onlyDemoUpdate)

    ''' <summary>
    ''' Rückgabewerte von registerDemoUser
    ''' </summary>
    Public Enum serverAktionErgebnis
        Fehler = 0
        Bereits_vorhanden = 1
        Erfolgreich = 2
    End Enum

    ''' <summary>
    ''' Downloads aBLicence.zip into the shared temp setup folder through loadFiles, reads the file
    ''' named by sZipFile in that folder as text, deletes it and returns the text. Returns "" when
    ''' the download reports failure or anything throws.
    ''' </summary>
    Public Function loadLizenzvertrag(proxy As WebProxy, zipOrdner As String, fortschritt As ClassFortschritt) As String
        Dim licenceZip As String
        Dim setupOrdner As String
        Dim sZipFile As String

        loadLizenzvertrag = ""
        Try
            setupOrdner = getTempSetupOrdner()
            sZipFile = CStr(16)

            ' The null-conditional call lets callers pass Nothing for the progress object, unlike
            ' markArchives and installArchives, which call it directly.
            fortschritt?.update(0, "Lizenz-Bedingungen laden ...", 0)
            If Not loadFiles(proxy, zipOrdner, "aBLicence.zip", setupOrdner, fortschritt) Then Exit Function
            fortschritt?.update(0, "", 0)

            licenceZip = setupOrdner + "\" + sZipFile
            loadLizenzvertrag = loadText(licenceZip, False)
            deleteFile(licenceZip, False, False)
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Opens aBSetupDatabase.mdb in the given folder, using the password that kennwortAnpassen
    ''' returns. Returns Nothing when opening fails or throws, so callers must check the result. The
    ''' open database is handed to the caller, which passes it on to markArchives and
    ''' installArchives for the Archives and Files tables.
    ''' </summary>
    Public Function getSetupDatabase(ordner As String) As ClassDatenbank
        Dim setupDatabase As ClassDatenbank
        Dim pwd As String

        getSetupDatabase = Nothing
        Try
            pwd = kennwortAnpassen("{database-password}")
            setupDatabase = New ClassOleDbDatenbank(getTimeoutSec, ordner + "\aBSetupDatabase.mdb", "", "", pwd, "")
            If Not setupDatabase.open() Then Exit Function
            getSetupDatabase = setupDatabase
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' ermittelt den Proxy der System-Einstellungen für die URL (Nothing, wenn die URL ohne Proxy erreicht wird)
    ''' </summary>
    Public Function getHttpProxy(url As String, ByRef proxy As IWebProxy) As Boolean
        ' The result tells whether the lookup ran, not whether a proxy is needed: True with proxy
        ' set to Nothing means a direct connection. False comes only from an exception, such as
        ' New Uri rejecting a malformed URL, and in that case proxy is left as the caller had it.
        getHttpProxy = False
        Try
            Dim systemProxy As IWebProxy = System.Net.WebRequest.GetSystemWebProxy()
            ' The system proxy gets the current Windows user's credentials, so a proxy that
            ' requires authentication can be passed without a prompt.
            systemProxy.Credentials = CredentialCache.DefaultCredentials
            If systemProxy.IsBypassed(New Uri(url)) Then
                proxy = Nothing
            Else
                proxy = systemProxy
            End If
            getHttpProxy = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getbrimeVex12DatenPfad() As String
        getbrimeVex12DatenPfad = ""
        Try
            ' GetSetting reads from the current user's VB and VBA Program Settings registry area
            ' and returns the "" default when the value is absent.
            getbrimeVex12DatenPfad = GetSetting("brimeVex", "Optionen", "Daten-Verzeichnis", "")
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Nimmt unterschiedliche Prüfmöglichkeiten, bei Update, Neuinstallation 
    ''' </summary>
    Public Function checkPfade(programmPfad As String, datenPfad As String, typProgramm As installTyp, typDatabase As installTyp) As Boolean
        checkPfade = False
        Try
            ' Option Compare Text makes this comparison case-insensitive, so "C:\App" and "c:\app"
            ' count as the same folder and are rejected.
            If programmPfad = datenPfad Then
                aBMsgBox("Programm- und Daten-Verzeichnis dürfen nicht gleich sein")
                Exit Function
            End If
            ' The two legacy-file checks run for every install type, before the type-specific
            ' checks; the first failing check shows its message and returns False.
            If existDatei(programmPfad + "\aBDorbenex.exe") Then
                aBMsgBox("Das Programm kann nicht in einem alten brimeVex 12.0-Programm-Verzeichnis installiert werden. Geben Sie ein neues Programm-Verzeichnis an!")
                Exit Function
            End If
            If existDatei(programmPfad + "\aBProtocolInit.mdb") Then
                aBMsgBox("Das Programm kann nicht in einem alten brimeVex 2006-Programm-Verzeichnis installiert werden. Geben Sie ein neues Programm-Verzeichnis an!")
                Exit Function
            End If
            ' A new program install does not need the folder yet, because installArchives creates
            ' it; update and keineAktion both require the program folder to exist.
            Select Case typProgramm
                Case installTyp.installNew
                Case Else 'nicht Neuinstallation
                    If Not existOrdner(programmPfad) Then
                        aBMsgBox("Ungültiges Programm-Verzeichnis '" + programmPfad + "'.")
                        Exit Function
                    End If
            End Select
            ' For data, a new install must not find the folder already present, an update must
            ' find it, and keineAktion skips the check.
            Select Case typDatabase
                Case installTyp.keineAktion
                Case installTyp.installNew
                    If existOrdner(datenPfad) Then
                        aBMsgBox("Das Daten-Verzeichnis '{Info1}' existiert bereits. Führen Sie eine Update-Installation durch.", datenPfad)
                        Exit Function
                    End If
                Case installTyp.installUpdate
                    If Not existOrdner(datenPfad) Then
                        aBMsgBox("Ungültiges Daten-Verzeichnis '{Info1}'.", datenPfad)
                        Exit Function
                    End If
            End Select
            checkPfade = True
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Opens aBProgram.mdb in the program folder and joins the distinct computer names that have a
    ''' non-null logged_in_at into one sorted string, for example "PC1, PC2". An empty result means
    ''' either no logins or that the database could not be opened.
    ''' </summary>
    Public Function getEingeloggteRechner(programmOrdner As String) As String
        Dim pgmDb As ClassDatenbank
        Dim pwd As String
        Dim rst As ClassRecordset
        Dim sSql As String
        Dim i As Integer, computerName As String

        getEingeloggteRechner = ""
        Try
            pwd = kennwortAnpassen("{database-password}")
            pgmDb = New ClassOleDbDatenbank(getTimeoutSec, programmOrdner + "\aBProgram.mdb", "", "", pwd, "")
            If Not pgmDb.open() Then Exit Function

            sSql = "SELECT DISTINCT computer_name FROM Logins WHERE NOT logged_in_at IS NULL ORDER BY computer_name"
            rst = pgmDb.createRst(sSql)
            If rst.open() Then
                ' Rows of ClassRecordset are read 1-based here, from 1 to count.
                For i = 1 To rst.count()
                    computerName = nzStr(rst.getRow(i).getValue("computer_name"))
                    ' The separator goes in only before the second and later names, so there is
                    ' never a leading or trailing comma.
                    If getEingeloggteRechner <> "" Then getEingeloggteRechner = getEingeloggteRechner & ", "
                    getEingeloggteRechner = getEingeloggteRechner & computerName
                Next
                rst.close()
            End If
            pgmDb.close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Empties the Logins table of aBProgram.mdb, after which getEingeloggteRechner returns "". The
    ''' result is that of execute, or False when the database does not open.
    ''' </summary>
    Public Function resetLogins(programmOrdner As String) As Boolean
        Dim pgmDb As ClassDatenbank
        Dim pwd As String
        Dim sSql As String

        resetLogins = False
        Try
            pwd = kennwortAnpassen("{database-password}")
            pgmDb = New ClassOleDbDatenbank(getTimeoutSec, programmOrdner + "\aBProgram.mdb", "", "", pwd, "")
            If Not pgmDb.open() Then Exit Function

            ' "DELETE * FROM" is Access/Jet SQL syntax, matching the OleDb .mdb connection.
            sSql = "DELETE * FROM Logins"
            resetLogins = pgmDb.execute(sSql)
            pgmDb.close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Markiert die zu installierenden Dateien neu.
    ''' Einzelne Dateien werden geprüft.
    ''' </summary>
    Public Function markArchives(setupDatabase As ClassDatenbank,
                                 programmPfad As String,
                                 datenPfad As String,
                                 typProgramm As installTyp,
                                 typDatabase As installTyp,
                                 appDef As ClassApplDef,
                                 vorlagenNichtKopieren As Boolean,
                                ByRef gesamtGröße As Integer,
                                 kundennummer As String,
                                 fortschritt As ClassFortschritt) As Boolean

        ' First clears every mark in Archives. It then loads the active archives allowed by the
        ' module filter for the customer and application list, sets mark on each that needs
        ' installing, and sums their sizes into gesamtGröße. installArchives later loads only
        ' marked rows, so this must run first on the same setup database. A cancel returns False,
        ' and marks already written stay set.
        Dim sSql As String
        Dim rec As ClassDbRecord
        Dim recl As ClassDbRecordList
        Dim archivID As Integer
        Dim fileType As dateiTyp
        Dim fileUpdate As Boolean
        Dim Bedingung As String, appListe As String
        Dim count As Integer = 0

        markArchives = False
        Try
            ' The total is reset before anything can fail, so a failed call reports 0 or a partial
            ' sum.
            gesamtGröße = 0
            ' Clearing all marks first prevents marks from an earlier run from reaching
            ' installArchives.
            sSql = "UPDATE Archives SET mark=false"
            If Not setupDatabase.execute(sSql) Then Exit Function

            appListe = appDef.actApplListe
            Bedingung = appendBedingung("not deactivated", getModulZusatzFilter(kundennummer, appListe))

            If vorlagenNichtKopieren Then
                ' The clause added here is "NOT file_type IN (2,5)", so templates and the init
                ' template are neither marked nor counted in the size.
                Bedingung = appendBedingung(Bedingung, "NOT file_type IN (" + CStr(dateiTyp.dateiVorlage) + "," + CStr(dateiTyp.dateiInitVorlage) + ")", "AND")
            End If

            sSql = "SELECT * FROM Archives WHERE " + Bedingung
            recl = setupDatabase.loadRecords("Archives", Bedingung, "*", "")
            If recl Is Nothing Then Exit Function
            ' fortschritt is used without a null check, so it must not be Nothing here.
            fortschritt.setCount(recl.Count)
            For Each rec In recl
                If fortschritt.actAbbruch Then Exit Function
                count += 1
                fortschritt.update(count, "")
                archivID = nzInt(rec.getValue("ID"))
                ' A file_type outside the enum matches neither outer Case, so fileUpdate stays
                ' False and the archive is not marked.
                fileType = nzInt(rec.getValue("file_type"))
                fileUpdate = False

                Select Case fileType
                    Case dateiTyp.dateiProgramm 'Programm
                        Select Case typProgramm
                            Case installTyp.keineAktion
                                fileUpdate = False
                            Case installTyp.installNew
                                fileUpdate = True
                            Case installTyp.installUpdate
                                ' Program archives are always checked for changed versions or
                                ' dates, not just for missing files.
                                fileUpdate = fehltDateiOderGeändert(archivID, setupDatabase, programmPfad, True)
                        End Select
                    Case dateiTyp.dateiVorlage, dateiTyp.dateiDatenbankx, dateiTyp.dateiDatenbankVorlage, dateiTyp.dateiInitVorlage
                        Select Case typDatabase
                            Case installTyp.keineAktion
                                fileUpdate = False
                            Case installTyp.installNew
                                fileUpdate = True
                            Case installTyp.installUpdate
                                ' Only templates (2) and database templates (4) are checked for
                                ' changes; databases (3) and the init template (5) are marked on
                                ' update only when a file is missing, so existing user databases
                                ' are not replaced.
                                fileUpdate = fehltDateiOderGeändert(archivID, setupDatabase, datenPfad, fileType = dateiTyp.dateiVorlage Or fileType = dateiTyp.dateiDatenbankVorlage)
                            Case Else
                        End Select
                End Select
                If fileUpdate Then
                    rec.setValue("mark", True)
                    ' Each marked record is written back on its own, keyed by ID.
                    setupDatabase.update("Archives", "ID", rec)
                    gesamtGröße += nzInt(rec.getValue("size"))
                End If
            Next

            markArchives = True
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Walks the Files rows of one archive and returns True at the first file that is missing or,
    ''' when auchGeänderte is set, changed. It returns False when every file is present and current,
    ''' and also when the Files lookup fails. destination_path is relative to zielOrdner: "C:\Prog"
    ''' with "WebApp" and "a.js" becomes "C:\Prog\WebApp\a.js".
    ''' </summary>
    Private Function fehltDateiOderGeändert(IDArchiv As Integer, dbInterface As ClassDatenbank, zielOrdner As String, auchGeänderte As Boolean) As Boolean
        Dim recl As ClassDbRecordList
        Dim rec As ClassDbRecord
        Dim fileName As String, pfad As String, pwd As String
        Dim zeitDb As Date
        Dim zeitDatei As Date
        Dim versionDB As String, versionDatei As String

        fehltDateiOderGeändert = False
        Try
            recl = dbInterface.loadRecords("Files", "IDArchive=" + CStr(IDArchiv), "*")
            If recl Is Nothing Then Exit Function
            For Each rec In recl
                fileName = nzStr(rec.getValue("file_name"))
                pfad = nzStr(rec.getValue("destination_path"))
                pwd = nzStr(rec.getValue("DatabasePassword"))
                If pfad = "" Then
                    pfad = zielOrdner
                Else
                    pfad = zielOrdner + "\" + pfad
                End If
                fileName = pfad + "\" + fileName
                If Not existDatei(fileName) Then
                    fehltDateiOderGeändert = True
                    Exit Function
                End If
                If auchGeänderte Then
                    versionDB = nzStr(rec.getValue("version"))
                    If versionDB <> "" Then 'Version geprüft
                        If pwd <> "" Then
                            versionDatei = getMdbVersion(fileName, pwd)
                        Else
                            versionDatei = FileVersionInfo.GetVersionInfo(fileName).FileVersion
                        End If
                        fehltDateiOderGeändert = versionDatei <> versionDB
                    Else
                        ' Without a stored version, the file's last-write time is compared with
                        ' the stored date within the tolerance of CompareDate.
                        zeitDatei = FileDateTime(fileName)
                        zeitDb = CDate(rec.getValue("date"))
                        fehltDateiOderGeändert = Not CompareDate(zeitDatei, zeitDb)
                    End If
                    If fehltDateiOderGeändert Then Exit Function
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' One tick is 100 ns, so 600,000,000 ticks is 60 seconds in either direction. For example,
    ''' 12:00:00 and 12:00:59 match, but 12:00:00 and 12:01:01 do not.
    ''' </summary>
    Private Function CompareDate(date1 As Date, date2 As Date) As Boolean
        CompareDate = False
        Try
            'Zeit hat in Db maximal 6 Stellen nach Komma.
            CompareDate = Math.Abs(date1.Subtract(date2).Ticks) <= 600000000
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the .mdb and reads the first record of its Info table. It takes database_version, or
    ''' object_version when that field exists and is later, and returns it as a short date string.
    ''' It returns "" when the file does not open, Info has no record, or DatabaseNoObjectVersion is
    ''' true. The caller compares "" against a non-empty stored version, so it treats the file as
    ''' changed.
    ''' </summary>
    Public Function getMdbVersion(datei As String, databaseKennwort As String) As String
        Dim databaseArch As ClassDatenbank
        Dim recMdb As ClassDbRecord = Nothing, feldVersion As ClassDbFeld
        Dim databaseVersion As Date, objectVersion As Date

        getMdbVersion = ""
        databaseArch = Nothing
        Try
            databaseKennwort = kennwortAnpassen(databaseKennwort)
            databaseArch = New ClassOleDbDatenbank(getTimeoutSec, datei, "", "", databaseKennwort, "")
            If Not databaseArch.open Then Exit Function
            If Not databaseArch.loadRecordSel(recMdb, "Info", "", "*") Then Exit Function

            If recMdb Is Nothing Then Exit Function
            databaseVersion = CDate(recMdb.getValue("database_version"))

            If nzBool(recMdb.getValue("DatabaseNoObjectVersion")) Then Exit Function
            feldVersion = recMdb.findFeldx("object_version")
            If Not feldVersion Is Nothing Then
                objectVersion = CDate(feldVersion.actWert)
                If objectVersion > databaseVersion Then
                    databaseVersion = objectVersion
                End If
            End If
            ' ToShortDateString uses the current culture, so the stored version matches only when
            ' it was written in the same date format.
            getMdbVersion = databaseVersion.ToShortDateString
        Catch ex As Exception
            showError(ex)
        Finally
            ' The Finally block closes the database on every path, including each early Exit
            ' Function.
            If Not databaseArch Is Nothing Then databaseArch.close()
        End Try
    End Function

    ''' <summary>
    ''' Installs in two phases. First, each marked archive is downloaded into the temp setup folder,
    ''' its byte count is checked against Archives.size, its listed files are unpacked into the
    ''' Program, Database or Template staging folder, and the zip is deleted. Then the staging
    ''' folders are copied to programmPfad and, when datenPfad is set, to datenPfad, and staging is
    ''' cleared. An empty datenPfad skips creating and copying the data and template staging
    ''' folders.
    ''' </summary>
    Public Function installArchives(proxy As IWebProxy,
                                    setupDatabase As ClassDatenbank,
                                    sourceOrdner As String,
                                    ordnerTrennzeichen As String,
                                    programmPfad As String,
                                    datenPfad As String,
                                    fortschritt As ClassFortschritt) As Boolean

        Dim pwd As String, setupOrdner As String, ProgramOrdner As String, DatenOrdner As String = "", VorlagenOrdner As String = ""
        Dim setupInstallFile As String, zielOrdner As String = "", zipPfad As String
        Dim dateiZielOrdner As String, dateiDatenOrdner As String
        Dim recl As ClassDbRecordList, rec As ClassDbRecord
        Dim files As ClassDbRecordList
        Dim file As ClassDbRecord
        Dim archivID As Integer, fileID As String, archivName As String, pfad As String, fileName As String
        Dim fileType As dateiTyp
        Dim progressText As String
        Dim bytesDone As Integer
        Dim size As Integer
        Dim dateiEntpacken As Boolean
        Dim count As Integer = 0
        Dim sourceZipOrdner As String = ""

        installArchives = False
        Try
            setupOrdner = getTempSetupOrdner()
            ProgramOrdner = setupOrdner + "\Program Files"
            ' initSetupOrdner wipes leftovers from an earlier run, so stale files are never copied
            ' to the targets.
            If Not initSetupOrdner(ProgramOrdner, fortschritt) Then Exit Function
            If datenPfad <> "" Then
                DatenOrdner = setupOrdner + "\Database Files"
                If Not initSetupOrdner(DatenOrdner, fortschritt) Then Exit Function
                VorlagenOrdner = setupOrdner + "\Template Files"
                If Not initSetupOrdner(VorlagenOrdner, fortschritt) Then Exit Function
            End If

            pwd = kennwortAnpassen("{database-password}")
            ' The condition "mark" selects only the rows that markArchives flagged.
            recl = setupDatabase.loadRecords("Archives", "mark", "*")

            If recl Is Nothing Then Exit Function

            For Each rec In recl
                count += 1
                archivID = nzInt(rec.getValue("ID"))
                archivName = nzStr(rec.getValue("name"))
                fileType = nzInt(rec.getValue("file_type"))
                size = nzInt(rec.getValue("size"))
                Select Case fileType
                    Case dateiTyp.dateiProgramm
                        ' The caller's separator lets sourceOrdner be either a folder path or a
                        ' URL base.
                        sourceZipOrdner = sourceOrdner & ordnerTrennzeichen & ProgramZipOrdner
                        zielOrdner = ProgramOrdner
                    Case dateiTyp.dateiDatenbankx, dateiTyp.dateiDatenbankVorlage, dateiTyp.dateiInitVorlage
                        sourceZipOrdner = sourceOrdner & ordnerTrennzeichen & DataZipOrdner
                        zielOrdner = DatenOrdner
                    Case dateiTyp.dateiVorlage
                        sourceZipOrdner = sourceOrdner & ordnerTrennzeichen & DataZipOrdner
                        zielOrdner = VorlagenOrdner
                End Select

                setupInstallFile = archivName + ".zip"
                progressText = CStr(count) + "/" + CStr(recl.Count) + ": "
                ' A False from update is treated as a cancel and ends the install.
                If Not fortschritt.update(0, progressText & archivName & ".zip laden ...", 0) Then Exit Function

                If Not downloadFile(sourceZipOrdner, proxy, setupInstallFile, setupOrdner, fortschritt, bytesDone) Then Exit Function

                ' The download must match the stored size exactly. For example, a size of 1048576
                ' with 1048000 bytes received shows the message and aborts.
                If bytesDone <> size Then
                    aBMsgBox("Das Archiv '{Info1}' hat eine unerwartete Größe", archivName)
                    Exit Function
                End If
                ' The progress offset grows by each archive's bytes, so later downloads report
                ' progress on top of the total already done.
                fortschritt.actOffset += bytesDone

                files = setupDatabase.loadRecords("Files", "IDarchive=" + CStr(archivID), "ID, file_name, destination_path")

                If files Is Nothing Then Exit Function
                For Each file In files
                    fileID = nzStr(file.getValue("ID"))
                    fileName = nzStr(file.getValue("file_name"))
                    pfad = nzStr(file.getValue("destination_path"))
                    ' An empty destination_path targets the staging root and the data root;
                    ' otherwise the subfolder is created in staging before files are unpacked into
                    ' it.
                    If pfad = "" Then
                        dateiZielOrdner = zielOrdner
                        dateiDatenOrdner = datenPfad
                    Else
                        dateiZielOrdner = zielOrdner + "\" + pfad
                        If Not createOrdner(dateiZielOrdner) Then Exit Function

                        dateiDatenOrdner = datenPfad + "\" + pfad
                    End If
                    If fileType = dateiTyp.dateiDatenbankx Or fileType = dateiTyp.dateiInitVorlage Then
                        ' Existence is checked in the real data folder, not in staging, so
                        ' databases and the init template already present at the destination are
                        ' left as they are.
                        dateiEntpacken = Not existDatei(dateiDatenOrdner + "\" + fileName)
                    Else
                        dateiEntpacken = True
                    End If
                    If dateiEntpacken Then
                        fortschritt.update(0, progressText & "Datei '" & fileName & "' aus Archiv entpacken ...", 0)
                        ' Files are extracted one by one, by ID and name, with the database
                        ' password, so only the files listed for the archive are unpacked.
                        unzipDatei(setupOrdner + "\" + archivName + ".zip", dateiZielOrdner, pwd, fileID, fileName)
                    End If
                Next

                zipPfad = setupOrdner + "\" + archivName + ".zip"
                ' Each zip is deleted once its files are out, so the temp folder holds at most one
                ' archive at a time.
                deleteFile(zipPfad, False, False)
            Next

            fortschritt.reset()

            fortschritt.update(0, "Programm-Dateien aktualisieren ...", 0)
            If Not existOrdner(programmPfad) Then createOrdner(programmPfad, True)
            ' Overwrites files in programmPfad with the staged program tree; a failed copy aborts
            ' before any data is touched.
            If Not verzeichnisCopy(ProgramOrdner + "\*.*", programmPfad, False, True, True, fortschritt) Then
                Exit Function
            End If
            'mit der neuen Geräteverwaltung
            If existDatei(programmPfad + "\aBDorbenex_TogetherFX.exe") Then
                ' The delete runs after the copy, so this executable is gone afterwards even if an
                ' archive supplied it.
                deleteFile(programmPfad + "\aBDorbenex_TogetherFX.exe", False, False)
            End If

            If datenPfad <> "" Then
                fortschritt.update(0, "Datenbanken kopieren und Vorlagen aktualisieren ...", 0)
                ' A newly created folder can inherit NTFS compression from its parent, so only a
                ' freshly created data folder is checked here.
                If Not existOrdner(datenPfad) Then
                    createOrdner(datenPfad, True)
                    If Not checkKomprimierterOrdner(datenPfad, fortschritt) Then Exit Function
                End If
                If Not verzeichnisCopy(DatenOrdner + "\*.*", datenPfad, False, True, True, fortschritt) Then
                    Exit Function
                End If
                ' Templates are copied with two extra arguments that the database copy above does
                ' not pass.
                If Not verzeichnisCopy(VorlagenOrdner + "\*.*", datenPfad, False, True, True, fortschritt, "", True) Then
                    Exit Function
                End If
            End If

            fortschritt.update(0, "Temp. Installationsdateien löschen ...", 0)
            ' Staging is cleared only after a successful copy; any failure before this leaves the
            ' staged files for initSetupOrdner to remove next time.
            verzeichnisDel(ProgramOrdner + "\*.*")
            If datenPfad <> "" Then
                verzeichnisDel(DatenOrdner + "\*.*")
                verzeichnisDel(VorlagenOrdner + "\*.*")
            End If
            installArchives = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getTempSetupOrdner() As String
        getTempSetupOrdner = ""
        Try
            ' loadLizenzvertrag and installArchives share this one location under the user's temp
            ' folder.
            getTempSetupOrdner = getTempOrdner() + "\valraNor-Setup"
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Deletes an existing staging folder recursively and then recreates it empty with MkDir. The
    ''' check after the delete requires the folder itself to be gone, not just emptied. MkDir throws
    ''' when the parent is missing, which is caught and returns False.
    ''' </summary>
    Private Function initSetupOrdner(ordner As String, fortschritt As ClassFortschritt) As Boolean
        initSetupOrdner = False
        Try
            If existOrdner(ordner) Then
                fortschritt.update(0, "Alte temp. Installationsdateien löschen ...", 0)
                verzeichnisDel(ordner + "\*.*", True, True)
                If existOrdner(ordner) Then
                    aBMsgBox("Der temp. Installationsordner {Info1} kann nicht vollständig gelöscht werden.", ordner)
                    Exit Function
                End If
            End If
            MkDir(ordner)
            initSetupOrdner = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Die mdb wurde zur Datenbank-Bereinigung (Compact&Repair)  kurz nicht komprimiert. Anschliessend sollte sie auch nicht mehr komprimiert sein, da immer ADS-Dateien angelegt werden.
    ''' </summary>
    Private Function checkKomprimierterOrdner(datenOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim info As System.IO.DirectoryInfo
        Dim ordnerObjekt As ManagementObject
        Dim returnvalue As Integer

        checkKomprimierterOrdner = False
        Try
            info = My.Computer.FileSystem.GetDirectoryInfo(datenOrdner)
            ' Without the Compressed attribute the function returns True and WMI is never called.
            If (info.Attributes And FileAttributes.Compressed) = FileAttributes.Compressed Then
                fortschritt.update(0, "Komprimierung für das Datenverzeichnis '" & datenOrdner & "' aufheben ...", 0)
                ' The WMI object path needs backslashes doubled and quotes escaped, so "C:\Data"
                ' becomes Name='C:\\Data'.
                ordnerObjekt = New ManagementObject("Win32_Directory.Name='" + datenOrdner.Replace("\", "\\").Replace("'", "\'") + "'")
                'Die Methode UncompressEx wird nicht unterstützt auf Windows Server 2003, Windows XP,
                'oder Windows 2000, siehe Microsoft Style Guide for Technical Publications und
                'Dokumentation von Microsoft Windows Management Instrumentation (WMI).
                returnvalue = ordnerObjekt.InvokeMethod("UncompressEx", {"", "", True})
                ' A WMI return value of 0 means the uncompress succeeded; any other value leaves
                ' the folder wholly or partly compressed and aborts the data install.
                If returnvalue <> 0 Then
                    aBMsgBox("Das Datenverzeichnis '{Info1}' ist ganz oder teilweise komprimiert. Bitte dekomprimieren Sie das Datenverzeichnis!", datenOrdner)
                    Exit Function
                End If
            End If
            checkKomprimierterOrdner = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' After the install, shows the success message and, if the user agrees, returns the command
    ''' line that starts the program. The line is a quoted executable path followed by /data_path,
    ''' /DatenordnerTyp, /DemoMail, /user and /password switches. It returns "" when
    ''' no_auto_start=1, when the user answers No, or on an error.
    ''' </summary>
    Public Function getStartDatei(programmOrdner As String, datenOrdner As String, programmBezeichnung As String, typProgramm As installTyp, datenordnerTyp As typDatenordnerpfad, flagOpenBlog As Boolean, demoMailAdresse As String) As String
        Dim startDatei As String = ""
        Dim frage As String

        getStartDatei = ""
        Try
            frage = "Die Installation wurde erfolgreich abgeschlossen."
            If flagOpenBlog Then
                frage = frage & vbNewLine & "Unser Blog mit den Update-Informationen wird automatisch geöffnet."
            End If
            ' The no_auto_start option is read from Environment.CommandLine, while the values
            ' below come from getCmdLine.
            If getOption(Environment.CommandLine, "no_auto_start") = "1" Then
                aBMsgBox(frage)
                Exit Function
            End If

            frage = frage + vbNewLine & vbNewLine + "Soll '{Info1}' nun gestartet werden?"

            If aBMsgBoxX(frage, YesNo, Yes, "", programmBezeichnung) <> Yes Then Exit Function
            Dim user As String
            Dim password As String
            Dim startupFile As String
            user = getOption(getCmdLine, "user")
            password = getOption(getCmdLine, "password")
            ' lokalerAnLokalenOrdner always starts aBMainFX.exe with an empty data_path; other
            ' types may override the executable through exeName, falling back to aBMainFX.exe.
            Select Case datenordnerTyp
                Case typDatenordnerpfad.lokalerAnLokalenOrdner
                    startupFile = "aBMainFX.exe"
                    datenOrdner = ""
                Case Else
                    startupFile = getOption(getCmdLine, "exeName")
                    If startupFile = "" Then
                        startupFile = "aBMainFX.exe"
                    End If
            End Select
            ' CStr of the enum writes its numeric value. With "C:\Prog" and "D:\Data" the line
            ' starts "C:\Prog\aBMainFX.exe" /data_path=D:\Data, and user and password are copied
            ' through from this process's command line.
            startDatei = """" + programmOrdner + "\" + startupFile + """ /data_path=" + datenOrdner + " /DatenordnerTyp=" + CStr(datenordnerTyp) + " /DemoMail=" + demoMailAdresse + " /user=" + user + " /password=" + password
            If datenordnerTyp = typDatenordnerpfad.lokalerOrdnerChangeTimeConvert Then
                startDatei = startDatei + " /remote=1"
            End If
            getStartDatei = startDatei
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows a message, then opens a mail draft with OS details and empty contact fields for the
    ''' user to fill in. The recipient depends on the country prefix, where "49" selects the
    ''' domestic support, and within that on whether the license is original.
    ''' </summary>
    Public Sub openMailSetupFehlgeschlagen(betreff As String, lizenz As ClassLizenz, Optional meldung As String = "")
        Dim mailEmpfänger As String, mailText As String = ""
        Dim OSName As String = "", OSVersion As osLanguage = osLanguage.undefiniert, osServicePack As String = "", is64Bit As Boolean = False

        Try

            Dim Firma As String
            If telefonNummerBereinigen(landesVorwahlBestimmen(), True, False) = "49" Then
                If lizenz.actOriginal Then
                    mailEmpfänger = "support@vendor-de.example"
                Else
                    mailEmpfänger = "sales@vendor-de.example"
                End If
                Firma = "valraNor! Software GmbH"
            Else
                mailEmpfänger = "support@vendor-intl.example"
                Firma = "valraNor! Software"
            End If

            If meldung = "" Then meldung = "Die Installation wurde nicht erfolgreich beendet. " + vbNewLine + "Es wird eine E-Mail generiert, in der Sie die Felder 'Ansprechpartner' und 'Telefon-Nummer' ausfüllen können." + vbNewLine + "Versenden Sie diese E-Mail bitte an die " & Firma & "." + vbNewLine + "Ein Mitarbeiter wird sich mit Ihnen in Verbindung setzen."
            ' {Firma} is replaced case-insensitively, so callers can pass their own text
            ' containing the placeholder, as checkFrameworkSqlServerProbleme does.
            meldung = textErsetzen(meldung, "{Firma}", Firma, CompareMethod.Text)
            aBMsgBox(meldung, "", "")

            getOSInfos(OSName, OSVersion, is64Bit, osServicePack)
            ' getOSInfos fills the variables passed by reference; their initial values stay if it
            ' sets nothing.
            mailText = "Betriebssystem: " & OSName & "(" & OSVersion & ")" & vbNewLine & "Service Pack: " & osServicePack & vbNewLine & "64-Bit: " & elteTra.ModulDatentypen.dataToString(is64Bit, dbFeldTyp.typJaNein) & vbNewLine & vbNewLine &
            "Ansprechpartner:" & vbNewLine &
            "Telefon-Nummer:"

            OpenMail(mailEmpfänger, betreff, "", "", mailText)
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the service pack either from the URL, for an internet source, or from sourceOrdner
    ''' plus the file name. And and Or both evaluate every operand here, so an empty sourceOrdner
    ''' still passes when both datei and url are set. Example: "D:\Setup" with "sp.exe" opens
    ''' "D:\Setup\sp.exe".
    ''' </summary>
    Friend Function openServicePack(sourceOrdner As String, datei As String, url As String) As Boolean
        Dim pfad As String

        openServicePack = False
        Try
            If sourceOrdner = "" And (datei = "" Or url = "") Then
                Exit Function
            End If
            If isInternetDownload(sourceOrdner) Then
                pfad = url
            Else
                pfad = sourceOrdner + "\" + datei
            End If
            openServicePack = openDokumentShell(pfad, AppWinStyle.NormalFocus, "")
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    '''  Mögliche Kombinationen: Windows 2018 x64 + SQL-Server Datenordner keine SYMDEC-Datei, weil nur SitePack via Windows Ordner vorhanden
    '''                         Windows 2012 x64 + SQL-Server Datenordner keine SYMDEC-Datei
    '''                         Windows 7 x64 + SQL-Server local DB Datenordner mit SYMDEC-Datei
    '''                         Windows 8.1 x64 + SQL-Server Express SERVER\SQLExpress Datenordner mit SYMDEC-Datei
    '''                         Windows 2012 x64 + local DB Datenordner mit SYMDEC-Datei => Hier nicht unterstützt, weil weder Playground, noch Server 
    ''' </summary>
    Public Sub checkFrameworkSqlServerProbleme(datenordner As String, lizenz As ClassLizenz)
        Try

            ' The stored flag makes this check run until the problem has been reported once; after
            ' that, it exits immediately.
            If CBool(actOptionsAllgemein.getOption("System", "FrameworkProblemeGeprüft", dbFeldTyp.typJaNein, False)) Then Exit Sub
            ' Only the computer that holds the data folder runs the check.
            If getPcName <> getRechnerNameFromPfad(datenordner) Then Exit Sub 'Da Connection-Optionen vom Client geprüft werden

            If Not ModulSystemVoraussetzungen.isSqlServer2012Installed() Then Exit Sub
            If Not checkForWindowsUpdateInstalled("Microsoft .NET Framework 4 Client Profile\KB2840628") Then Exit Sub

            ' The flag is set before the mail opens, and only when both conditions hold, so
            ' without SQL Server 2012 or the patch the check repeats on later runs.
            actOptionsAllgemein.setOption("System", "FrameworkProblemeGeprüft", dbFeldTyp.typJaNein, True)
            openMailSetupFehlgeschlagen("Microsoft .NET Framework 4 Patch (KB2840628) mit SQL-Server 2012", lizenz, "Über die Windows Update Funktion wurde auf Ihrem Rechner ein Patch für das Microsoft .NET Framework 4 installiert, der in Verbindung mit dem SQL-Server 2012 zu Problemen bei der Protokollierung im Programm führen kann." + vbNewLine + vbNewLine +
                                        "Damit wir prüfen können, ob Ihr Rechner von dem Problem betroffen ist, führen Sie bitte einen der folgenden Punkte durch:" + vbNewLine + vbNewLine +
                                         "Sollte ein E-Mail-Programm vorhanden sein, wird eine E-Mail generiert, in der Sie bitte die Felder 'Ansprechpartner' und 'Telefon-Nummer' ausfüllen." + vbNewLine +
                                         "Versenden Sie diese E-Mail bitte an die {Firma}." + vbNewLine +
                                         "Ein Support-Mitarbeiter der {Firma} wird sich mit Ihnen in Verbindung setzen." + vbNewLine +
                                         vbNewLine +
                                         "Sollte kein E-Mail-Programm vorhanden sein, setzen Sie sich bitte mit unserem Support unter " + lizenz.actSupport.actTelefon + " in Verbindung.")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for HKLM\Software\Microsoft\Updates\ plus regPath and returns True only when the key
    ''' exists and has a non-empty InstalledDate. A 32-bit process sees the WOW6432Node view of this
    ''' key on 64-bit Windows.
    ''' </summary>
    Public Function checkForWindowsUpdateInstalled(regPath As String) As Boolean
        Dim regKey As RegistryKey
        Dim installationDate As String

        checkForWindowsUpdateInstalled = False
        Try
            regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Updates\" & regPath, False)
            If regKey Is Nothing Then Exit Function
            installationDate = nzStr(regKey.GetValue("InstalledDate"))
            regKey.Close()
            checkForWindowsUpdateInstalled = installationDate <> ""
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every top-level .js file in the WebApp folder except aBStudio.js, together with a
    ''' .bak file of the same base name. For example, x.js also removes x.bak. The name test is
    ''' case-insensitive under Option Compare Text. A missing WebApp folder makes GetFiles throw,
    ''' which is caught and shown.
    ''' </summary>
    Public Sub alteJSDateienLöschen(programmOrdner As String)
        Dim files As ReadOnlyCollection(Of String)
        Dim jsFile As String
        Dim bakFile As String

        Try
            files = FileIO.FileSystem.GetFiles(programmOrdner + "\WebApp", FileIO.SearchOption.SearchTopLevelOnly, "*.js")
            For Each jsFile In files
                If ModulDatei.getName(jsFile, "\") <> "aBStudio.js" Then
                    deleteFile(jsFile, False, True)
                    bakFile = cutExtension(jsFile) + ".bak"
                    If existDatei(bakFile) Then
                        deleteFile(bakFile, False, True)
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Module
