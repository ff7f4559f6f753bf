' Handles archive documents and templates. It classifies files by extension, drags, opens and
' edits archived documents, and lets the user pick a server template and fetch it locally.
' getVorlageLokal calls getVorlageServer, which takes its dialog filter from getVorlagenFilter;
' the chosen file is then downloaded. editDokument uses getDokumentBezug and hatTermine to decide
' whether the edit form offers appointments. Option Compare Text makes string comparisons here
' case-insensitive, so an extension "DOCX" matches "docx". Every routine catches its own
' exceptions and reports them through showError instead of throwing.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.Windows

Public Module ModulArchiv

    Public Const ArchivBearbeitungOrdner As String = "Archiv-Bearbeitung"

    ''' <summary>
    ''' The first five members have explicit values 0 to 4, so dokumentMitPlatzhalter and
    ''' dokumentOhnePlatzhalter become 5 and 6. getVorlagenTyp never returns unbekannt or
    ''' dokumentMitPlatzhalter.
    ''' </summary>
    Public Enum dokumentTyp
        unbekannt = 0
        dokumentWord = 1
        dokumentExcel = 2
        dokumentOutlook = 3
        dokumentPDF = 4
        dokumentMitPlatzhalter
        dokumentOhnePlatzhalter
    End Enum

    ''' <summary>
    ''' Follow-up action read from the archive document form; editDokument acts only on
    ''' aufgabeAnlegen and terminAnlegen.
    ''' </summary>
    Public Enum typAktion
        keineAktion
        aufgabeAnlegen
        terminAnlegen
    End Enum

    ''' <summary>
    ''' Maps the extension to a document kind. An unrecognised extension or an error leaves the
    ''' starting value dokumentOhnePlatzhalter.
    ''' </summary>
    Public Function getVorlagenTyp(ByVal datei As String) As dokumentTyp
        Dim erg As dokumentTyp
        Dim extension As String

        erg = dokumentTyp.dokumentOhnePlatzhalter
        Try

            extension = getExtension(datei)
            ' rtf is grouped with the Word formats here, whereas openDokument hands rtf to the
            ' shell.
            If extension = "doc" Or extension = "docm" Or extension = "docx" Or extension = "rtf" Then
                erg = dokumentTyp.dokumentWord
            ElseIf extension = "pdf" Then
                ' A PDF counts as dokumentPDF only when isAcrobatInstalled returns True; otherwise
                ' it stays dokumentOhnePlatzhalter.
                If isAcrobatInstalled() Then
                    erg = dokumentTyp.dokumentPDF
                End If
            ElseIf extension = "msg" Or extension = "oft" Then
                erg = dokumentTyp.dokumentOutlook
            ElseIf extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Then
                erg = dokumentTyp.dokumentExcel
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function


    Public Sub dragDokument(ByVal dragSource As FrameworkElement, ByVal doku As ClassDokument)
        Dim dragData As DataObject
        Dim fileNames(0) As String
        Dim datei As String

        Try
            ' A missing document or an empty path (checked below) ends silently without starting a
            ' drag.
            If doku Is Nothing Then
                Exit Sub
            End If

            datei = doku.getDatei(Nothing)
            If datei = "" Then
                Exit Sub
            End If

            fileNames(0) = datei
            ' The single path goes into a FileDrop data object, the format file drop targets read.
            ' The WPF DoDragDrop call blocks until the drag ends.
            dragData = New DataObject(DataFormats.FileDrop, fileNames)
            DragDrop.DoDragDrop(dragSource, dragData, DragDropEffects.Copy)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the archive document form for one record and returns its result. On a positive result
    ''' with a task or appointment action, it passes that action and the record to
    ''' raiseAufgabeTerminAnlegen.
    ''' </summary>
    Public Function editDokument(ByVal applikationUI As ClassApplikationUI, ByVal dokuZeile As ClassObjektRecord) As Boolean
        Dim erg As Boolean
        Dim termin As Boolean
        Dim form As FormularArchivDokument
        Dim recordBezug As ClassObjektRecord

        erg = False
        Try
            recordBezug = getDokumentBezug(dokuZeile)
            ' Without a related record, termin stays False and no appointment check is made.
            If recordBezug Is Nothing Then
                termin = False
            Else
                termin = hatTermine(applikationUI.actApplikation, recordBezug.actDefinition)
            End If

            form = New FormularArchivDokument(applikationUI, dokuZeile, termin, True, True)
            openForm(form, applikationUI.actWindow, True)
            ' The form's result is read after openForm returns. The follow-up action is looked at
            ' only when that result is True.
            erg = form.actErg

            If erg Then
                Select Case form.actAktion
                    Case typAktion.aufgabeAnlegen, typAktion.terminAnlegen
                        applikationUI.raiseAufgabeTerminAnlegen(form.actAktion, dokuZeile)
                End Select
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returns True when hatRelationInklAbleitungen finds a relation between the given definition
    ''' and the one loaded for IDObjektAufgabenTermine.
    ''' </summary>
    Public Function hatTermine(ByVal applikation As ClassApplikation, _
                               ByVal def As ClassObjektDefinition) As Boolean
        Dim def1 As ClassObjektDefinition
        Dim erg As Boolean

        erg = False
        Try

            ' Exit Function returns the function's default, False, for a missing definition.
            If def Is Nothing Then
                Exit Function
            End If

            def1 = applikation.getObjektDefinition(ModulObjTypConst.IDObjektAufgabenTermine, True)
            erg = hatRelationInklAbleitungen(def, def1)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Tries the link fields in a fixed order: BezugIDInstanz, IDWeitereDaten, IDSchaden,
    ''' IDVertrag, then IDAdresse. The first one that yields a record wins, so a document linked to
    ''' both a contract and an address returns the contract. All lookups use the same flags and
    ''' nurAktive. If none matches, or an error occurs, the result is Nothing.
    ''' </summary>
    Public Function getDokumentBezug(ByVal dokuZeile As ClassObjektRecord) As ClassObjektRecord
        Dim erg As ClassObjektRecord

        erg = Nothing
        Try
            erg = dokuZeile.getObjektZeile("BezugIDInstanz", False, False, ModulObjTypConst.deleteAuswahl.nurAktive)
            If erg Is Nothing Then
                erg = dokuZeile.getObjektZeile("IDWeitereDaten", False, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                If erg Is Nothing Then
                    erg = dokuZeile.getObjektZeile("IDSchaden", False, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                    If erg Is Nothing Then
                        erg = dokuZeile.getObjektZeile("IDVertrag", False, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                        If erg Is Nothing Then
                            erg = dokuZeile.getObjektZeile("IDAdresse", False, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Opens a file for the user. Word and Excel formats go through the automation helpers, and
    ''' every other extension (pdf, rtf, msg and so on) goes through openDokumentShell. The result
    ''' is True when a document or workbook object came back or the shell call reports success.
    ''' </summary>
    Public Function openDokument(ByVal datei As String) As Boolean
        Dim erg As Boolean
        Dim wordApp As Word.Application = Nothing
        Dim wordDoku As Word.Document = Nothing
        Dim excelApp As Excel.Application = Nothing
        Dim excelWorkbook As Excel.Workbook = Nothing
        Dim extension As String

        erg = False
        Try

            ' An empty path returns False; the Finally block still runs on this exit.
            If datei = "" Then
                Exit Function
            End If

            extension = getExtension(datei)
            If extension = "doc" Or extension = "docx" Or extension = "docm" Then
                wordDoku = openWordDokument(wordApp, datei, True, False, False)
                erg = wordDoku IsNot Nothing
            ElseIf extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Then
                excelWorkbook = openExcelDokument(excelApp, datei, True, False, False)
                erg = excelWorkbook IsNot Nothing
            Else
                erg = openDokumentShell(datei, AppWinStyle.NormalFocus, "")
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Runs on every exit, including errors and the empty-path exit, so whichever of the
            ' four references this call holds is released.
            releaseComObject(wordDoku)
            releaseComObject(wordApp)
            releaseComObject(excelWorkbook)
            releaseComObject(excelApp)
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Lets the user pick a template on the server and returns the path DateiAuswahlEx gives back;
    ''' erg stays empty on an error.
    ''' </summary>
    Public Function getVorlageServer(ByVal applikationUI As ClassApplikationUI, _
                                     ByVal typ As dokumentTyp, _
                                     ByVal auswahl As String, _
                                     ByVal flagBericht As Boolean, _
                                     ByVal vaterFrm As Window, _
                                     Optional ByVal ordner As String = "") As String
        Dim erg As String
        Dim datei As String
        Dim filter As String
        Dim anzahl As Integer = 1

        erg = ""
        Try
            ' The application's template path is used only when the caller gives no folder. With
            ' flagBericht, a Berichte subfolder is appended and created on the server if missing,
            ' so a template path P becomes P\Berichte.
            If ordner = "" Then
                ordner = applikationUI.actApplikation.getVorlagenPfad(True)
                If flagBericht Then
                    ordner = ordner & "\" & "Berichte"
                    If Not applikationUI.actApplikation.existOrdnerServer(ordner) Then
                        applikationUI.actApplikation.createOrdnerServer(ordner, True)
                    End If
                End If
            End If

            filter = getVorlagenFilter(typ)
            ' For dokumentOhnePlatzhalter, the dialog gets 7 instead of 1 as anzahl and an empty
            ' folder, discarding any folder passed in or computed above.
            If typ = dokumentTyp.dokumentOhnePlatzhalter Then
                ' nur Platzhalterfreie Dateien anbieten
                anzahl = 7
                ordner = ""
            End If

            datei = DateiAuswahlEx(applikationUI, False, "Vorlage auswählen", ordner, auswahl, filter, anzahl, True, vaterFrm, "")
            erg = datei
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Builds a file dialog filter of description|pattern pairs joined by "|", with several
    ''' patterns in one entry separated by ";". Word, PDF, Outlook and Excel each get their own
    ''' entries. Every other kind, such as unbekannt or the placeholder kinds, gets a combined list:
    ''' all supported formats first, then each group, then all files.
    ''' </summary>
    Public Function getVorlagenFilter(ByVal typ As dokumentTyp) As String
        Dim erg As String
        erg = ""
        Try
            Select Case typ
                Case dokumentTyp.dokumentWord
                    erg = "Word-Dokumente (*.doc, *.docm, *.docx)|*.doc;*.docm;*.docx" & "|" &
                          "RTF-Dokumente (*.rtf)|*.rtf"
                Case dokumentTyp.dokumentPDF
                    erg = "Adobe PDF-Dateien (*.pdf)|*.pdf"
                Case dokumentTyp.dokumentOutlook
                    erg = "Outlook-Mail (*.msg, *.oft)|*.msg;*.oft"
                Case dokumentTyp.dokumentExcel
                    erg = "Excel-Dokumente (*.xls, *.xlsm, *.xlsx)|*.xls;*.xlsm;*.xlsx"
                Case Else
                    erg = "Unterstützte Vorlagen|*.doc;*.docm;*.docx;*.pdf;*.rtf;*.xls;*.xlsm;*.xlsx;*.msg;*.oft" & "|" &
                          "Word-Dokumente (*.doc, *.docm, *.docx)|*.doc;*.docm;*.docx" & "|" &
                          "RTF-Dokumente (*.rtf)|*.rtf" & "|" &
                          "Adobe PDF-Dateien (*.pdf)|*.pdf" & "|" &
                          "Excel-Dokumente (*.xls, *.xlsm, *.xlsx)|*.xls;*.xlsm;*.xlsx" & "|" &
                          "Outlook-Mail (*.msg, *.oft)|*.msg;*.oft" & "|" &
                          "Alle Dateien (*.*)|*.*"
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Resolves a template on the server and returns what downloadFileSync gives for it. When datei
    ''' is given, no dialog appears and the server path is simply ordner\datei, so ordner "V" and
    ''' datei "a.docx" give "V\a.docx". Otherwise the user chooses through getVorlageServer, with
    ''' ordner passed as its folder.
    ''' </summary>
    Public Function getVorlageLokal(ByVal vaterFrm As Window, _
                                    ByVal applikationUI As ClassApplikationUI, _
                                    ByVal ordner As String, _
                                    ByVal dokumentTyp As dokumentTyp, _
                                    Optional ByVal datei As String = "", _
                                    Optional ByVal auswahl As String = "", _
                                    Optional ByVal flagBericht As Boolean = False) As String
        Dim erg As String
        Dim dateiServer As String

        erg = ""
        Try

            If datei = "" Then
                dateiServer = getVorlageServer(applikationUI, dokumentTyp, auswahl, flagBericht, vaterFrm, ordner)
                ' An empty choice returns an empty string without downloading anything.
                If dateiServer = "" Then
                    Return erg
                End If
            Else
                dateiServer = ordner & "\" & datei
            End If

            erg = applikationUI.actApplikation.downloadFileSync(dateiServer, Nothing, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function
End Module
