Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.VisualBasic
Imports elteTra
Imports elteTra.ConstAbl
Imports elteTra.ModulAblaufsteuerung
Imports elteTra.ModulDatei
Imports elteTra.ModulLicense
Imports elteTra.ModulMeldung
Imports elteTra.ModulString
Imports elteTra.ModulSystem
Imports System.Windows

''' <summary>
''' Server backup: SQL database with a weekday rotation, then the document archive, then the
''' remaining files of the data folder.
''' </summary>
Public Module ModulBackup

    Public Const backupSchritte As Integer = 3


    ''' <summary>
    ''' Runs in a fixed order: SQL backup, index rebuild, log shrink, archive copy, data folder
    ''' copy. A failing step or a cancel through fortschritt returns False and skips all later
    ''' steps. fortschritt must not be Nothing.
    ''' </summary>
    Public Function serverDatenSicherung(ByVal anmeldung As ClassAnmeldung, ByVal datenbank As ClassDatenbank, ByVal datenPfad As String,
                                             ByVal archivOrdner As String, ByVal backupPfad As String, ByVal datumLetzteSicherung As Date?,
                                             ByVal nurÄnderungen As Boolean, ByVal nurNeueDokumente As Boolean, ByVal fortschritt As ClassFortschritt) As Boolean
        serverDatenSicherung = False

        Try

            ' Validierung, ob Verzeichnis und Unter-Ordner für Backup vorhanden:
            If backupPfad = "" Or
                    istUnterordner(backupPfad, datenPfad) Or
                    istUnterordner(datenPfad, backupPfad) Then

                ' Rejected in both directions, because otherwise the final data folder copy would
                ' copy into its own source.
                aBMsgBox("Ungültiges Backup-Verzeichnis.")
                Exit Function

            End If

            If Not existOrdner(backupPfad) Then
                createOrdner(backupPfad)
            End If

            ' An empty backup folder forces the full folder copy of the archive instead of the
            ' date-based archivKopieren.
            If isFolderEmpty(backupPfad) Then
                ' liegen keine Dokument vor, d.h. es ist noch keine Sicherung erfolgt
                nurNeueDokumente = False
            End If

            ' ---------------------------------------------------------------------------

            If Not fortschritt.update(0, "SQL-Datenbank sichern") Then Exit Function

            ' Sicherung erst überhaupt, sonst ggf. Fehler: "Datei ist schon vorhanden"
            If Not sqlSicherung(datenbank, anmeldung.actBackupPfadServer, backupPfad, anmeldung.actDatenbank, "aBDatabase", fortschritt) Then Exit Function

            ' SQL-ServerDB Index neu aufbauen
            sqlIndizesNeuAufbauen(datenbank, False, fortschritt)

            ' ---------------------------------------------------------------------------

            ' SQL-LOG-File ggf. komprimieren: KEIN BACKUP, aber "Warnung" in SQL-LOG-File erzeugt
            ' durch Verkleinerungs-Versuch von .log-file --> Knatsch!
            Dim logFile As String = datenPfad & "\aBDatabase.ldf"
            ' Only checked when the log file lies in datenPfad under the fixed name
            ' aBDatabase.ldf.
            If existDatei(logFile) Then
                If Not fortschritt.update(1, "SQL-Datenbank komprimieren") Then Exit Function

                ' 209,715,200 bytes is 200 × 1,048,576, that is 200 MiB. Smaller log files are
                ' left as they are.
                Dim fio As New FileInfo(logFile)
                ' Wenn die LOG-Datei größer als 200 MB, dann verkleinern:
                If fio.Length > 209715200 Then
                    sqlDatenbankKomprimieren(getTimeoutSec, anmeldung.actServer, anmeldung.actBenutzer, anmeldung.actKennwort, anmeldung.actDatenbank)
                End If
            End If


            ' ---------------------------------------------------------------------------

            ' Datenordner:

            If Not fortschritt.update(0, "Dokumente kopieren") Then Exit Function

            ' Archiv-Ordner ins Verzeichnis "Backup" kopieren:
            ' Zugriff über "\" nicht über "C$". Folge-Sicherung immer im gleichen Ordner
            Dim zielArchivPfad As String = backupPfad & "\Archiv"

            ' Copies per document record changed since datumLetzteSicherung, or all records if
            ' that is Nothing. The other branch copies the whole folder tree.
            If nurNeueDokumente Then

                ' NUR bei Backups auf individuelle Datum aus DB zugreifen:
                If Not archivKopieren(datenbank, archivOrdner, zielArchivPfad, datumLetzteSicherung, nurÄnderungen, True, fortschritt) Then Exit Function

            Else

                ' hier aber wirklich die ganze Struktur inkl Folder kopieren
                ' bei "nurNeueDokumente" ist alles schon durch "archivKopieren" abgehandelt!!
                If Not verzeichnisCopy(archivOrdner & "\*.*",
                                       zielArchivPfad, nurÄnderungen, True, True, fortschritt) Then Exit Function

            End If

            If Not fortschritt.update(0, "Vorlagen/Abfragen kopieren") Then Exit Function

            ' Datenbank-Dateien, temporäre Dateien und das Archiv nicht kopieren:
            Dim dateifilter As String = "*.mdf;*.ldf;*.ldb;Temp *"
            ' The archive was already copied to backupPfad\Archiv above, so it is excluded here.
            ' Filter entries are separated by semicolons.
            dateifilter &= ";Archiv"

            If Not verzeichnisCopy(datenPfad & "\*.*",
                                   backupPfad, nurÄnderungen, True, True, fortschritt,
                                   dateifilter) Then Exit Function


            serverDatenSicherung = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Weekly rotation: the file is named dateiName-&lt;weekday&gt;.sic, so each weekday's backup
    ''' replaces the one from the week before, and at most seven files exist. The BACKUP statement
    ''' uses the server's view of the path; the check afterwards uses the local view.
    ''' </summary>
    Private Function sqlSicherung(ByVal dbInterface As ClassDatenbank, ByVal backupOrdnerServerSicht As String, ByVal backupOrdnerLokaleSicht As String,
                                  ByVal datenbank As String, ByVal dateiName As String, ByVal fortschritt As ClassFortschritt) As Boolean

        Dim backupSQL As String
        Dim tag As String

        ' SQL-Backup:
        ' wochentliches Rotationsprinzip:
        sqlSicherung = False

        Try
            ' With Sunday as the first day, Weekday returns 1 to 7, Sunday being 1.
            Select Case Weekday(Today, FirstDayOfWeek.Sunday)
                Case 1
                    tag = "Sonntag"
                Case 2
                    tag = "Montag"
                Case 3
                    tag = "Dienstag"
                Case 4
                    tag = "Mittwoch"
                Case 5
                    tag = "Donnerstag"
                Case 6
                    tag = "Freitag"
                Case 7
                    tag = "Samstag"
                Case Else
                    tag = "Unbekannt"
            End Select

            tag &= ".sic"

            Dim filePathNameServerView As String = backupOrdnerServerSicht & "\" & dateiName & "-" & tag
            Dim filePathNameLocalView As String = backupOrdnerLokaleSicht & "\" & dateiName & "-" & tag

            ' Names are escaped for T-SQL: "]" is doubled inside brackets and "'" inside the
            ' string literal, e.g. a database a]b becomes [a]]b]. WITH INIT overwrites the backup
            ' sets in the existing file, which is what makes the rotation reuse it.
            backupSQL = "BACKUP DATABASE [" & Replace(datenbank, "]", "]]") & "] TO DISK = '" & Replace(filePathNameServerView, "'", "''") & "' WITH INIT, NOFORMAT, MAXTRANSFERSIZE=1048576"

            fortschritt.update(0, getBezeichnungPara("SQL-Datenbank '{Info1}' sichern als '{Info2}' (aus Server-Sicht!)", datenbank, filePathNameServerView))

            ' Taken from this machine's clock just before the backup, for comparison with the
            ' modification time of the file.
            Dim serverNow As Date = Now
            If Not dbInterface.execute(backupSQL) Then Exit Function

            ' PLAUSI: durch Fehlkonfiguration von Backup-Verzeichnissen, können wir durch Anpassung (Sicherheitsupdates)
            ' des SQL-Servers durchrutschen und nun auf dem Server ein älteres, bzw. gar kein Backup mehr vorliegen haben!
            ' KONTROLLE: Prüfen, ob die Datei jetzt an der Stelle, für die sie gedacht ist, vorliegt:
            ' Wenn 'backupOrdnerLokaleSicht' und 'filePathNameServerView' nicht auf die gleiche Stelle verweisen
            ' (mit einer min-Zeitspanne von 60 min), dann Warn-Meldung:
            '   ... dann ist biizu das Server-DOCS-Verzeichnis NICHT freigegeben worden!  
            If Not existDatei(filePathNameLocalView) Then
                aBMsgBox("ACHTUNG! Die SQL-Datenbank '{Info1}' konnte nicht als '{Info2}' (lokale Sicht) " &
                         "gesichert werden. Unbedingt abklären!!", datenbank, filePathNameLocalView)
                Exit Function
            Else
                Dim fileInfo As ClassFileInfo = getFileInfo(filePathNameLocalView)
                ' If getFileInfo returns Nothing, the age check is skipped and the backup counts
                ' as successful.
                If Not fileInfo Is Nothing Then
                    ' A file more than 60 minutes older than the start is left over from an
                    ' earlier run, so the two paths point to different folders. Example: start
                    ' 10:00, file from 08:30 gives 90 minutes, so a warning is shown and False
                    ' returned.
                    If DateDiff(DateInterval.Minute, fileInfo.actÄnderungsDatum, serverNow) > 60 Then
                        aBMsgBox("ACHTUNG! Die Backup-Verzeichnisse '{Info1}' (lokale Sicht) und " &
                                 "'{Info2}' (Server-Sicht) verweisen nicht auf den gleichen Ordner. " &
                                 "Unbedingt abklären!!", backupOrdnerLokaleSicht, backupOrdnerServerSicht)
                        Exit Function
                    End If
                End If
            End If

            ' LOG-File trunkatieren bzw. ggf. verkleinern?! Im Augenblick nicht machen:
            ' ---------------------------------------------------------------------------
            ' "Backup mit TRUNCATE_ONLY, allerdings ohne Fertigstellung eines Transaction Log Backup Vorgangs." 
            ' + Im SQL-Server-Management-Studio die DB aBDatabase öffnen --> Rechtsklick --> Tasks --> verkleinern --> Dateien --> Log
            '   --> oben Dateityp z.B. als Log selektieren --> gewünschte Größe eingeben 
            '   --> Mittels der Schaltfläche "Neu organisieren" die freien Seiten "Am Ende der Datei --> freigeben

            ' Sinn? Vorteil? Business-Logik, ...? ==> überhaupt nicht erforderlich, steht nicht zur Diskussion (nicht OLAP-Systeme)
            ' ---------------------------------------------------------------------------
            ' 5.12.2014: Aufruf Prozedur nun im Client, da Routine serverPlus() vom Client aufgerufen wird.

            sqlSicherung = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Copies every document file named in the document table from archivOrdner to zielArchivPfad,
    ''' keeping relative subfolders. With abgleichen, dateiAbgleichen is used instead. Returns False
    ''' if loading fails, on cancel, or when the user declines to continue.
    ''' </summary>
    Public Function archivKopieren(ByVal dbInterface As ClassDatenbank, archivOrdner As String, ByVal zielArchivPfad As String, ByVal abDatum As Date?,
                                   ByVal nurÄnderungen As Boolean, ByVal backup As Boolean, ByVal fortschritt As ClassFortschritt,
                                   Optional ByVal abgleichen As Boolean = False) As Boolean

        Dim quellDatei As String
        Dim zielDatei As String
        Dim zielOrdner As String
        Dim dateiName As String
        Dim kopiert As Boolean
        Dim ausdruckAbDatum As String
        Dim sqlWhere As String
        Dim records As ClassDbRecordList
        ' Starts at 1 and advances for every record, including empty names, so the progress
        ' position matches the record index.
        Dim count As Integer = 1

        archivKopieren = False


        Try

            fortschritt.update(1, "Dokumente laden ...")

            If abgleichen Then
                ' Prüfen, ob im .docs-Ordner vorhanden ist:
                zielOrdner = archivOrdner
                If Not existOrdner(zielOrdner) Then
                    createOrdner(zielOrdner)
                End If
            End If

            ' Prüfen, ob im .backup-Ordner vorhanden ist:
            zielOrdner = zielArchivPfad
            If Not existOrdner(zielOrdner) Then
                createOrdner(zielOrdner)
            End If

            Dim feldName As String = dbFieldNameArc_DocInfo

            ' Auswahl abDatum?
            If abDatum Is Nothing Then
                sqlWhere = ""
            Else
                ausdruckAbDatum = sqlDateTime(abDatum.Value)
                ' The comparison is inclusive, so a document changed exactly at the given time is
                ' copied again rather than missed.
                sqlWhere = "system_last_change_at>=" & ausdruckAbDatum
            End If

            ' alle eintragen:
            records = dbInterface.loadRecords(dbTableName_Dokument,
                                              sqlWhere,
                                              feldName)

            ' A Nothing result ends with False. An empty list runs no iteration and returns True.
            If ReferenceEquals(records, Nothing) Then Exit Function

            fortschritt.setCount(records.Count)

            For Each record In records

                dateiName = nzStr(record.getValue(dbFieldNameArc_DocInfo))

                If dateiName <> "" Then

                    quellDatei = archivOrdner & "\" & dateiName
                    zielDatei = zielArchivPfad & "\" & dateiName

                    If abgleichen Then
                        ' With abgleichen, the source folder is created as well, so both sides
                        ' exist before dateiAbgleichen runs.
                        zielOrdner = cutName(quellDatei) ' = Verzeichnis von quellDatei
                        If Not existOrdner(zielOrdner) Then createOrdner(zielOrdner, True)
                    End If

                    ' .backup-File kopieren:
                    zielOrdner = cutName(zielDatei)
                    If Not existOrdner(zielOrdner) Then createOrdner(zielOrdner, True)

                    ' Fortschritt
                    If Not fortschritt.update(count, "Dokument " & count & "/" & records.Count & ": " & getName(dateiName)) Then Exit Function

                    If abgleichen Then
                        kopiert = dateiAbgleichen(quellDatei, zielDatei, backup)
                    Else
                        kopiert = dateiKopieren(quellDatei, zielDatei, nurÄnderungen, backup)
                    End If

                    If Not kopiert Then
                        ' Yes is the default and skips this file; No aborts the whole copy with
                        ' False.
                        Select Case aBMsgBoxX("Die Datei '{Info1}' kann nicht kopiert werden! Evtl. wird diese z.Zt. bearbeitet. Fortfahren?",
                                             MessageBoxButton.YesNo, MessageBoxResult.Yes, "", quellDatei)
                            Case MessageBoxResult.No
                                Exit Function
                        End Select
                    End If

                End If

                count += 1

            Next

            archivKopieren = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


End Module
