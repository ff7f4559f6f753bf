' Brings a scanned document into the application's archive in one of three ways, chosen by the
' "Typ" option in the "Scanning" section: a WIA acquire dialog, a TWAIN session that collects
' pages into a PDF, or an external program whose output folder is picked up afterwards. Callers
' construct the object, call init and go on only if it returns True, then call start. Every
' successful path hands files to insertDokumentInclDialog with the same reference record, info,
' draft flag, type and extra values. It also raises erfolgreichEingefügt. With Option Compare
' Text, string comparisons such as the scanner-name match ignore case.
Option Compare Text
Imports dalteVio.ModulSystemExt
Imports elteTra.ClassObjektDefinition
Imports elteTra.ModulSystem
Imports elteTra.ModulSuche
Imports elteTra.ModulFormat
Imports elteTra.ModulDialoge
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports dalteVio.ClassAbfrage
Imports elteTra.ModulDateiDatenbank
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulVerzeichnis
Imports elteTra.ModulObjektDefinition
Imports elteTra.ModulDatei
Imports elteTra.ModulKonstanten
Imports Saraff.Twain
Imports System.Drawing
Imports System.Windows
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.IO
Public Class ClassScanning
    ''' <summary>
    ''' Raised after scanned files have been passed to the archive, so that listeners can refresh.
    ''' </summary>
    Public Event erfolgreichEingefügt()


    Public actApplikationUI As ClassApplikationUI
    Private actBezugzeile As dalteVio.ClassObjektRecord
    ''' <summary>
    ''' When this has no value, init fills it with the application's default draft status.
    ''' </summary>
    Private actFlagEntwurf As Nullable(Of Boolean)
    Private actInfo As String
    Private actTyp As String
    ''' <summary>
    ''' Read from the options in init; it decides which branch start takes.
    ''' </summary>
    Private actScanTyp As ModulScanning.scannerEinstellungen
    Private Const actAbschnitt As String = "Scanning"

    Private actScanordner As String
    Private actScanProgramm As String
    ''' <summary>
    ''' A new GUID per instance, used as this object's key in actApplikationUI.actScanProzesse while
    ''' the external program runs.
    ''' </summary>
    Private actKey As String

    ''' <summary>
    ''' Exists only for the external-program path; init creates it there.
    ''' </summary>
    Private WithEvents actBwScanVorgang As System.ComponentModel.BackgroundWorker
    Private WithEvents actTwain As Twain32
    ''' <summary>
    ''' Built lazily by the TWAIN EndXfer handler and released in saveTwainDokument.
    ''' </summary>
    Private actPDFDoku As PdfDocument
    ''' <summary>
    ''' A fresh GUID-named folder under the application temp folder for each TWAIN run; it receives
    ''' the saved PDF and is deleted afterwards.
    ''' </summary>
    Private actScanUnterordner As String
    Private actZusatzWerte As Dictionary(Of String, Object)

    Public Sub New(ByVal applikationUI As ClassApplikationUI, _
                   ByVal bezugZeile As dalteVio.ClassObjektRecord, _
                   Optional info As String = "", _
                   Optional ByVal typ As String = "", _
                   Optional zusatzWerteDokument As Dictionary(Of String, Object) = Nothing, _
                   Optional entwurf As Nullable(Of Boolean) = Nothing)


        Try

            actApplikationUI = applikationUI
            actBezugzeile = bezugZeile
            actInfo = info
            actZusatzWerte = zusatzWerteDokument
            actFlagEntwurf = entwurf
            ' Runs before init reads "Typ", so older settings are moved to the current keys first.
            scannerParameterAnpassen()
            actTyp = typ


            actKey = newGUID()


        Catch ex As Exception
            showError(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Returns True only when the chosen scan path is ready. For the external program it also
    ''' requires a program and a folder. It then makes sure the folder exists and is empty, so that
    ''' after the scan only the new files are collected. Every early Exit Function leaves the result
    ''' False.
    ''' </summary>
    Public Function init() As Boolean
        Dim erfolgreich As Boolean = False
        Dim appl As dalteVio.ClassApplikation
        Dim antwort As MessageBoxResult
        Try
            appl = actApplikationUI.actApplikation
            If Not actFlagEntwurf.HasValue Then
                actFlagEntwurf = appl.getStandardEntwurfStatus()
            End If

            ' When the option is missing, the default 0 maps to scannerEinstellungen.Keine.
            actScanTyp = actOptionsAllgemein.getOption(actAbschnitt, "Typ", dbFeldTyp.typText, 0)

            If actScanTyp = scannerEinstellungen.ExternesProgramm Then
                actBwScanVorgang = New System.ComponentModel.BackgroundWorker
                actBwScanVorgang.WorkerSupportsCancellation = False

                actScanProgramm = nzStr(actOptionsAllgemein.getOption(actAbschnitt, "Program", dbFeldTyp.typText, getDefaultScanProgramm()))
                actScanordner = nzStr(actOptionsAllgemein.getOption(actAbschnitt, "Path", dbFeldTyp.typText, getDefaultScanOrdner(appl.actApplBezeichnung)))

                If actScanProgramm = "" Or actScanordner = "" Then
                    aBMsgBox("Tragen Sie zunächst unter den Arbeitsplatz-Einstellungen die Scan-Einstellungen ein.")
                    Exit Function
                End If

                If Not existOrdner(actScanordner) Then
                    createOrdner(actScanordner)
                Else
                    ' The count includes subfolders, so a folder holding only nested files still
                    ' triggers the warning.
                    If getDateiList(actScanordner & "\*.*", "", False, False, FileIO.SearchOption.SearchAllSubDirectories, False).Count > 0 Then
                        antwort = aBMsgBoxX("Der ausgewählte Scan-Ordner '{Info1}' ist nicht leer. Alle vorhandenen Dateien werden nun gelöscht!{Info2}Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.No, , actScanordner, vbNewLine & vbNewLine, )
                        If antwort = Windows.MessageBoxResult.No Then
                            Exit Function
                        End If
                    End If
                    ' Reached when the folder already existed and was empty or the user agreed to
                    ' the deletion. This clears old files before the program writes new ones.
                    verzeichnisDel(actScanordner & "\*.*")

                End If
            End If

            erfolgreich = True

        Catch ex As System.IO.IOException
            showError(ex)
            aBMsgBox("Der Inhalt des Scan-Ordners kann nicht gelöscht werden")
        Catch ex As Exception
            showError(ex)

        End Try
        Return erfolgreich
    End Function

    ''' <summary>
    ''' Runs one scan of the type chosen in init. The Finally always calls freeTwain, which returns
    ''' at once on the paths that never opened TWAIN.
    ''' </summary>
    Public Sub start()
        Dim scanDatei As WIA.ImageFile
        Dim cd As WIA.CommonDialog
        Dim zielDatei As String
        Dim frage As String
        Dim antwort As MessageBoxResult
        Dim dateiName As String

        Try

            Select Case actScanTyp
                Case scannerEinstellungen.WIA
                    cd = New WIA.CommonDialog
                    scanDatei = cd.ShowAcquireImage(WIA.WiaDeviceType.ScannerDeviceType, WIA.WiaImageIntent.GrayscaleIntent, WIA.WiaImageBias.MinimizeSize, "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False, True, False)
                    ' Nothing means the user cancelled the acquire dialog.
                    If scanDatei Is Nothing Then
                        Exit Sub
                    End If
                    dateiName = aBInputBoxX("Bitte geben sie einen Dateinamen für das gescannte Dokument ein", "Dateiname eingeben", "ScanDokument")

                    If dateiName = "" Then
                        Exit Sub
                    End If
                    ' The image goes into the application temp folder under the entered name plus
                    ' ".jpg". For example, "ScanDokument" becomes "...\ScanDokument.jpg". The file
                    ' is deleted after the insert dialog.
                    zielDatei = actApplikationUI.actApplikation.getTempApplOrdner & "\" & dateiName & ".jpg"
                    scanDatei.SaveFile(zielDatei)
                    scanDatei = Nothing
                    If zielDatei <> "" And existDatei(zielDatei) Then
                        actApplikationUI.insertDokumentInclDialog(actApplikationUI.actWindow, zielDatei, actBezugzeile, actInfo, CBool(actFlagEntwurf), , , , , , actTyp, , actZusatzWerte)
                        deleteFile(zielDatei)
                        RaiseEvent erfolgreichEingefügt()
                    End If


                Case scannerEinstellungen.TWAIN
                    ' Each TWAIN run gets its own GUID-named folder, so the saved PDF cannot clash
                    ' with an earlier run.
                    actScanUnterordner = actApplikationUI.actApplikation.getTempApplOrdner & "\" & newGUID

                    If Not existOrdner(actScanUnterordner) Then
                        createOrdner(actScanUnterordner)

                    End If

                    If Not initTwain() Then
                        Exit Sub
                    End If
                    ' Each page transferred here reaches actTwain_EndXfer, which appends it to
                    ' actPDFDoku.
                    actTwain.Acquire()

                    If actTwain.ImageCount = 0 Then
                        Exit Sub
                    End If
                    ' The question is worded in the singular after one page and in the plural
                    ' after several.
                    If actTwain.ImageCount = 1 Then
                        frage = "Soll eine weitere Seite gescannt werden?"

                    Else

                        frage = "Sollen weitere Seiten gescannt werden?"
                    End If
frageWeitereSeite:
                    antwort = aBMsgBoxX(frage, MessageBoxButton.YesNo, MessageBoxResult.No)

                    If antwort = MessageBoxResult.Yes Then
                        ' Later pages are scanned without showing the scanner dialog again. The
                        ' loop repeats until the user answers No, and then all pages are saved as
                        ' one PDF.
                        actTwain.ShowUI = False
                        actTwain.Acquire()

                        GoTo frageWeitereSeite

                    Else
                        saveTwainDokument()
                    End If

                Case Else
                    ' Registering under actKey keeps the scan in the application's list of running
                    ' scans until RunWorkerCompleted removes it.
                    actApplikationUI.actScanProzesse.Add(Me, actKey)
                    actBwScanVorgang.RunWorkerAsync()


            End Select

        Catch ex As TwainException
            ' A TwainException with condition Success is ignored, so only real TWAIN failures are
            ' shown.
            If ex.ConditionCode <> TwCC.Success Then

                showError(ex)
            End If

        Catch ex As Exception
            showError(ex)

        Finally
            freeTwain()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It blocks until the external scan program exits, which holds back
    ''' RunWorkerCompleted until the user has finished scanning.
    ''' </summary>
    Private Sub actBwScanVorgang_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles actBwScanVorgang.DoWork

        Try

            Using scanProzess As Process = Process.Start(actScanProgramm)
                scanProzess.WaitForExit()
            End Using
        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Runs after the external program ends. It offers to archive every visible top-level file in
    ''' the scan folder and deletes only files whose insert returned a record, so rejected files
    ''' stay in the folder. The event is raised whenever files were found, even if none was
    ''' inserted.
    ''' </summary>
    Private Sub actBwScanVorgang_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwScanVorgang.RunWorkerCompleted
        Dim antwort As MessageBoxResult
        Dim dateiName As String
        Dim info As String
        Dim dateiListe As Collection
        Dim dateiInfo As FileInfo
        Try

            antwort = aBMsgBoxX("Sollen die gescannten Dateien im Archiv abgelegt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes)

            If antwort = MessageBoxResult.Yes Then

                dateiListe = getDateiList(actScanordner & "\*.*", "", False, False, FileIO.SearchOption.SearchTopLevelOnly, False)

                If dateiListe.Count > 0 Then

                    For Each dateiName In dateiListe

                        dateiInfo = New FileInfo(actScanordner & "\" & dateiName)

                        ' Hidden and system files, such as files the operating system places in
                        ' folders, are skipped.
                        If (dateiInfo.Attributes And FileAttributes.Hidden) = 0 And _
                           (dateiInfo.Attributes And FileAttributes.System) = 0 Then

                            ' With no preset info, each file gets its own info from cutExtension
                            ' applied to its name.
                            If actInfo = "" Then
                                info = cutExtension(dateiName)
                            Else
                                info = actInfo
                            End If

                            dateiName = actScanordner & "\" & dateiName

                            If actApplikationUI.insertDokumentInclDialog(actApplikationUI.actWindow, _
                                                                      dateiName, _
                                                                      actBezugzeile, _
                                                                      info, _
                                                                      CBool(actFlagEntwurf), , , , , , actTyp, , actZusatzWerte) Is Nothing Then

                            Else
                                   deleteFile(dateiName)

                            End If
                        End If
                    Next
                    RaiseEvent erfolgreichEingefügt()
                End If

            End If
            ' Clearing the reference record and leaving actScanProzesse ends this object's part in
            ' the run.
            actBezugzeile = Nothing
            actApplikationUI.actScanProzesse.Remove(actKey)
        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    Private Sub actTwain_EndXfer(ByVal sender As Object, ByVal e As Twain32.EndXferEventArgs) Handles actTwain.EndXfer
        Dim bm As Bitmap
        Dim pf As System.Drawing.Imaging.PixelFormat
        Dim bd As Bitmap

        Try
            ' The document is created on the first page only, so every page of one start call
            ' lands in the same PDF.
            If actPDFDoku Is Nothing Then
                actPDFDoku = New PdfDocument
            End If
            pf = e.Image.PixelFormat

            ' Images with an indexed palette are turned into a new bitmap through Clone before
            ' insertion. Other formats are copied directly.
            If pf = Imaging.PixelFormat.Format1bppIndexed Or _
                pf = Imaging.PixelFormat.Format4bppIndexed Or _
                pf = Imaging.PixelFormat.Format8bppIndexed Or _
                pf = Imaging.PixelFormat.Indexed Then

                bm = New Bitmap(e.Image)

                bd = bm.Clone(New RectangleF(0, 0, bm.Width, bm.Height), Imaging.PixelFormat.DontCare)
                bm.Dispose()
                bm = Nothing

            Else
                bd = New Bitmap(e.Image)
            End If

            insertImageIntoPDFDoku(actPDFDoku, bd)
            ' Each page bitmap is disposed and a collection forced right away, so large scans do
            ' not pile up in memory across many pages.
            bd.Dispose()
            GC.Collect()


        Catch ex As Exception
            showError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Saves the collected pages under a name the user enters and passes the PDF to the insert
    ''' dialog. The Finally always disposes the PDF and deletes the run folder. If the name prompt
    ''' is cancelled, the scanned pages are therefore discarded.
    ''' </summary>
    Private Sub saveTwainDokument()
        Dim dateiName As String
        Dim zielDatei As String
        Try
            dateiName = aBInputBoxX("Bitte geben sie einen Dateinamen für das gescannte Dokument ein", "Dateiname eingeben", "ScanDokument")

            If dateiName = "" Then
                Exit Sub
            End If
            zielDatei = actScanUnterordner & "\" & dateiName & ".pdf"

            actPDFDoku.Save(zielDatei)

            If Not actApplikationUI.insertDokumentInclDialog(actApplikationUI.actWindow, zielDatei, actBezugzeile, actInfo, CBool(actFlagEntwurf), , , , , , actTyp, , actZusatzWerte) Is Nothing Then
                RaiseEvent erfolgreichEingefügt()
            End If


        Catch ex As Exception
            showError(ex)

        Finally

            If Not actPDFDoku Is Nothing Then
                actPDFDoku.Close()
                actPDFDoku.Dispose()
                actPDFDoku = Nothing

            End If

            If actScanUnterordner <> "" Then
                deleteOrdner(actScanUnterordner, False)

            End If

        End Try

    End Sub
    ''' <summary>
    ''' The null check covers calls from start on paths that never created actTwain. Teardown runs
    ''' in order: the data source is closed, then the source manager, then the object is disposed.
    ''' </summary>
    Private Sub freeTwain()
        Try

            If actTwain Is Nothing Then
                Exit Sub
            End If

            actTwain.CloseDataSource()
            actTwain.CloseDSM()
            actTwain.Dispose()
            actTwain = Nothing
        Catch ex As Exception
            showError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Opens the TWAIN source manager and picks a scanner. The stored "Scanner" name is matched
    ''' against every source's product name, ignoring case. If nothing matches, the user chooses a
    ''' source, and the choice is stored for next time. The result is True only if the data source
    ''' then opens.
    ''' </summary>
    Private Function initTwain() As Boolean
        Dim geöffnet As Boolean = False
        Dim standardScanner As Boolean
        Dim i As Integer
        Dim scannerName As String
        Dim zzScannerName As String
        Try
            actTwain = New Twain32
            actTwain.Country = TwCountry.Germany
            ' The source is disabled after each acquire, which allows start to call Acquire again
            ' for further pages.
            actTwain.DisableAfterAcquire = True
            actTwain.Language = TwLanguage.German
            actTwain.ShowUI = True

            actTwain.OpenDSM()

            standardScanner = False


            zzScannerName = nzStr(actOptionsAllgemein.getOption(actAbschnitt, "Scanner", dbFeldTyp.typText, ""))

            If zzScannerName <> "" Then

                For i = 0 To actTwain.SourcesCount - 1

                    scannerName = actTwain.GetSourceProductName(i)
                    If zzScannerName = scannerName Then
                        standardScanner = True

                        ' A different source index can only be set after the current data source
                        ' is closed.
                        If actTwain.SourceIndex = i Then
                            Exit For
                        Else
                            actTwain.CloseDataSource()
                            actTwain.SourceIndex = i
                            Exit For

                        End If
                    End If
                Next

            End If



            If Not standardScanner Then

                'nicht Standard Scanner
                Try
                    ' False from SelectSource, or a TwainException from it, means no source was
                    ' chosen. The function then returns False.
                    If Not actTwain.SelectSource() Then
                        Exit Function
                    End If

                Catch ex As TwainException
                    Exit Function
                End Try
                actOptionsAllgemein.setOption(actAbschnitt, "Scanner", dbFeldTyp.typText, actTwain.GetSourceProductName(actTwain.SourceIndex))
            End If

            geöffnet = actTwain.OpenDataSource()

        Catch ex As Exception
            showError(ex)

        End Try

        Return geöffnet
    End Function
End Class
