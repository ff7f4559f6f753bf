Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.VisualBasic
Imports elteTra
Imports elteTra.ModulMeldung

''' <summary>
''' Zips archive files that are not yet zipped into GUID-password zip files and updates their
''' document records. It reports the number of zips, the percentage saved and the MB saved through
''' ByRef arguments.
''' </summary>
Public Module ModulArchivKomprimieren

    '*****************************************************************************
    '***                Routinen im CLIENT / SERVER - Data-Layer               ***
    '*****************************************************************************
    Public Function serverArchivKomprimieren(ByVal dbInterface As ClassDatenbank, ByVal archivOrdner As String,
                                             ByRef countZip As Integer, ByRef prozent As Integer, ByRef gespartMB As Integer,
                                             ByVal fortschritt As ClassFortschritt) As Boolean

        serverArchivKomprimieren = False

        Dim zipFileName As String
        Dim password As String = ""
        Dim dateiName As String = ""

        ' Daten für die Statistik-Auswertungen
        ' Achtung: das wird ggf. überprüft!
        Dim archivVolumen As Long = 0
        Dim zippedArchivVolumen As Long = 0

        Dim recCount As Integer

        Dim record As ClassDbRecord = Nothing
        Dim recordstreamer As ClassRecordStreamer


        Try

            ' Reset first, so the caller never sees its own earlier values. After an exception,
            ' countZip may hold a partial count while prozent and gespartMB stay 0.
            countZip = 0
            prozent = 0
            gespartMB = 0

            If ReferenceEquals(fortschritt, Nothing) = False Then fortschritt.update(0, "Dokumente-Liste wird geladen ...")

            ' Records already marked as .zip are excluded, so a repeated run only handles
            ' documents that have not been zipped yet.
            recordstreamer = New ClassRecordStreamer(dbInterface, "Data_Dokumente",
                                     "NOT " & dbFieldNameArc_DocInfo & " LIKE '%.zip'",
                                     "system_ID,entwurf,info,password,dateninfo,typ", "system_ID",
                                     dbFeldTyp.typText, 500, 0, "", "", "", "")

            ' ProgressBar aktualisieren: insgesamt
            Dim count As Integer = recordstreamer.count()
            If Not ReferenceEquals(fortschritt, Nothing) Then fortschritt.setCount(count)


            Do

                Select Case recordstreamer.nextRecord(record)
                    Case ClassRecordStreamer.ergNext.ergError
                        ' programmed error, not necessary to handle that, but to exit loop
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        ' OK: recordData is valid
                End Select

                ' Counts every record read, including those without a file, so the progress
                ' matches the streamer's total.
                recCount += 1

                ' Batch vermerken
                If Not ReferenceEquals(fortschritt, Nothing) AndAlso
                                    Not fortschritt.update(recCount, "Dokument: " & recCount & "/" & count) Then
                    Exit Do
                End If

                ' Archiv-Dokumentdaten holen, incl. Passwort
                getArchivDokumentDaten(record, dateiName, password, "", False, "")


                ' wenn eine Datei dokumentiert ist
                If dateiName <> "" Then

                    ' Dateinamen schon hier ermitteln --> wird auch für's Löschen benötigt.
                    ' Wenn Datei im Archiv nicht vorhanden, 
                    ' d.h. wenn es sich um ein verweisendes Archiv handelt (z.B. FP-Projekte),
                    ' muss diese ebenso übersprungen werden.
                    Dim file As String = archivOrdner & "\" & dateiName
                    If existDatei(file) Then

                        ' wird als Ziel-Pfad verwendet, siehe ClientService.zipArchivFile():
                        ' auf Client wird der Name erzeugt und im Email-Attachment so verwendet
                        zipFileName = cutExtension(file) & ".zip"
                        ' wird in der Email als Passwort-Information mitgeliefert.
                        ' Evtl. wird der Text unter ModulKonstanten.lineBreakPasswordInfo einzeilig erzeugt.
                        password = newGUID()
                        ' auf dem Server muss das Archiv-File gezippt, das erzeugte ZIP mit GUID verschlüsselt werden:
                        If zipDatei(file, zipFileName, password) Then

                            ' Update der Archiv-Dokumentdaten incl. Passwort:
                            ' ... record setzen in Tabelle "Data_dokumente" vorbereiten:
                            ' zunächst Extension von und zip ersetzen, damit somit der Filter erfüllt wird (= NOT Extension LIKE '.zip')
                            record.setValue("dateninfo", cutExtension(dateiName) & ".zip", True)
                            ' The per-file GUID is stored with the record; this routine keeps the
                            ' zip password nowhere else.
                            record.setValue("password", konvertString(password), True)
                            ' The record is updated before the original is deleted. If the update
                            ' fails, the run ends with the original still in place next to the new
                            ' zip. The statistics gathered so far are still computed, and True is
                            ' returned.
                            If Not dbInterface.update(dbTableName_Dokument, "system_ID", record, dbFeldTyp.typText) Then
                                ' über res: Programm soll stoppen!
                                ' in Fortschritt ist auch Meldung des DB-Interface, d.h. kein showError() hier!
                                Exit Do
                            End If

                            ' Statistikdaten werden nur je Zip vermerkt: Anzahl applicationsÄndernzip und Speicherersparnis:
                            countZip += 1
                            ' Both sizes are read before deleteFile removes the original. Only
                            ' files that were zipped and recorded count towards the statistics.
                            archivVolumen += FileLen(file)
                            zippedArchivVolumen += FileLen(zipFileName)

                            ' The original is removed only after the zip was created and the
                            ' record was updated.
                            deleteFile(file)

                        End If
                    End If

                    ' sonst brauchen wir Datei nicht zu komprimieren, da sie nicht vorhandne ist

                End If

            Loop


            ' for Statistik-Auswertungen:
            ' berechnen und speichern
            If archivVolumen = 0 Then
                ' No zip was made, which also avoids a division by zero.
                prozent = 0
            Else
                ' 100L makes the multiplication Long. Example: 10,000,000 bytes zipped to
                ' 2,500,000 gives 25, so prozent is 75. Below, gespartMB uses decimal MB:
                ' 7,400,000 bytes saved gives 7.
                prozent = 100 - CType(zippedArchivVolumen * 100L / archivVolumen, Integer)
            End If

            ' Da die Speicherersparnis in MB gerechnet wird mit alle Faktoren 1000:
            gespartMB = CType((archivVolumen - zippedArchivVolumen) / 1000 / 1000, Integer)

            serverArchivKomprimieren = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

End Module
