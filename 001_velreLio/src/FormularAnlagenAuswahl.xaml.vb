' A window lists archived documents for the current record or its address and turns the ones the
' user marks into a collection of file paths. The constructor stores the context and restores the
' saved checkbox options. ContentRendered builds the list through updateListe and fills in the PDF
' password. Each checkbox change rebuilds the list filter. OK loads every marked document,
' converts Word and Excel files to PDF if asked, renames and locks the files, stores the paths in
' actAnlagen and closes the window. Closed saves the options and password on both OK and cancel.
Option Compare Text

Imports elteTra
Imports dalteVio

Public Class FormularAnlagenAuswahl
    Private actApplikationUI As ClassApplikationUI
    Private actZeile As ClassObjektRecord
    ''' <summary>
    ''' Created on the first updateListe call that runs after the window has loaded, then reused, so
    ''' later filter changes only replace the query's base selection.
    ''' </summary>
    Private WithEvents actListe As ClassTabelleDb
    ''' <summary>
    ''' When True, PDFs are never password-locked, even if a password is entered.
    ''' </summary>
    Private actPdfImmerOhneKennwort As Boolean
    ''' <summary>
    ''' Extra filter text that is always added to the built condition with AND.
    ''' </summary>
    Private actZusatzSelektion As String
    ''' <summary>
    ''' Set only at the end of a completed OK run, so a caller finding Nothing after the window
    ''' closes knows that nothing was selected.
    ''' </summary>
    Public actAnlagen As Collection = Nothing


    ''' <summary>
    ''' Setting IsChecked below fires the Checked handlers, but updateListe returns early because
    ''' the window is not loaded yet, so the list is first built in ContentRendered.
    ''' </summary>
    Public Sub New(applikationUI As ClassApplikationUI, zeile As ClassObjektRecord, Optional pdfImmerOhneKennwort As Boolean = False, Optional zusatzSelektion As String = "")

        Try
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

            '//Fenstergröße festlegen:
            checkWindowSize(Me, "SelectAttachments", True)
            '//Übernehmen:
            actZeile = zeile
            actApplikationUI = applikationUI
            actPdfImmerOhneKennwort = pdfImmerOhneKennwort
            actZusatzSelektion = zusatzSelektion
            ' The defaults apply when no option is saved: PDF conversion on, show-all off,
            ' main-address documents off.
            chkPDFFormat.IsChecked = CType(actOptionsAllgemein.getOption("System", "AttachmentsAsPDF", ModulDatentypen.dbFeldTyp.typJaNein, True), Boolean)
            chkShowAll.IsChecked = CType(actOptionsAllgemein.getOption("System", "AttachmentsShowAll", ModulDatentypen.dbFeldTyp.typJaNein, False), Boolean)
            chkShowDoksHauptadressen.IsChecked = CType(actOptionsAllgemein.getOption("System", "AttachmentsShowDocsHauptadresse", ModulDatentypen.dbFeldTyp.typJaNein, False), Boolean)
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs after the window is loaded, so IsLoaded is True and updateListe really builds the list
    ''' here.
    ''' </summary>
    Private Sub FormularAnlagenAuswahl_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Try
            '//Liste anzeigen:
            updateListe()
            '//Kennwort des Datenbankbenutzers vorbelegen:
            Dim kennwort As String

            '//Kennwort laden:
            kennwort = ModulPDF.getPDFKennwort(actApplikationUI.actApplikation)
            '//Kennwort prüfen:
            If kennwort = "-1" Then
                '//Es wurde nicht festgelegt:
                kennwort = ""
                '//Hinweis:
                aBMsgBox("ACHTUNG! Wir empfehlen dringend, ein " &
                             "Kennwort für die PDF-Erstellung zu definieren, damit die Dokumente nicht verändert werden können!")
                '//Fokus auf Kennwortfeld setzen:
                Me.txtPDFKennwort.Focus()
            Else
                '//Sonderzeichen aufbereiten:
                kennwort = konvertString(kennwort)
            End If
            ' The stored value passes through konvertString here and again in Closed before
            ' saving, so the two conversions must stay matched.
            txtPDFKennwort.Password = kennwort

        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs on both cancel and OK, so checkbox states and the typed password are saved either way;
    ''' the False argument saves the window size, where the constructor's True restores it.
    ''' </summary>
    Private Sub FormularAnlagenAuswahl_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try
            '//Liste freigeben:
            If actListe IsNot Nothing Then actListe.free()
            '//Fenstermaße sichern:
            checkWindowSize(Me, "SelectAttachments", False)
            '//PDF-Kennwort sichern:
            actApplikationUI.actApplikation.setGlobalDbOption("System", "PDFPassword", ModulDatentypen.dbFeldTyp.typText, konvertString(txtPDFKennwort.Password))
            actOptionsAllgemein.setOption("System", "AttachmentsAsPDF", ModulDatentypen.dbFeldTyp.typJaNein, chkPDFFormat.IsChecked)
            actOptionsAllgemein.setOption("System", "AttachmentsShowAll", ModulDatentypen.dbFeldTyp.typJaNein, chkShowAll.IsChecked)
            actOptionsAllgemein.setOption("System", "AttachmentsShowDocsHauptadresse", ModulDatentypen.dbFeldTyp.typJaNein, chkShowDoksHauptadressen.IsChecked)
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    Private Sub btnAbbruch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try
            ' Closing here leaves actAnlagen as Nothing.
            Me.Close()
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    Private Sub btnHilfe_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "eMailAttachments")
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' For each marked row it builds a target name from the row's Info text, converts or renames
    ''' the archive file, and collects the final path. Every Exit Sub inside the loop returns with
    ''' the window open and actAnlagen unchanged, so paths gathered so far are dropped.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        Dim col As Collection
        Dim ret As New Collection
        Dim datei As String
        Dim dok As ClassDokument
        Dim zeile As ClassObjektRecord
        Dim actWordApp As Word.Application = Nothing
        Dim actWordDokument As Word.Document
        Dim actWordAppExit As Boolean = False
        Dim actExcelApp As Excel.Application = Nothing
        Dim actExcelAppExit As Boolean = False
        Dim actExcel As Excel.Workbook
        Dim kurzinfo As String
        Dim info As String
        Dim pdfDatei As String
        Dim saveDatei As String

        Try
            '//Logik prüfen:
            col = actListe.getMarkierteZeilen
            ' With no marked rows nothing happens and the window stays open.
            If col Is Nothing Then Exit Sub
            '//Liste durchlaufen:
            For Each actRecord In col
                '//Zeile laden:
                zeile = CType(actRecord, ClassTabellenZeileDb).actZeile
                ' Kurzinfo only feeds status messages; Info, if not empty, becomes the new file
                ' name.
                kurzinfo = zeile.getKurzinfo
                info = nzStr(zeile.getValue("Info"))
                '//Info:
                showInfo("Dokument laden: " & kurzinfo)
                '//Dokument laden:
                dok = zeile.actApplikation.actDokumentenVerwaltung.newDokument(zeile)
                If dok Is Nothing Then Exit Sub
                '//Datei laden:
                datei = dok.getDatei(Nothing)
                If datei = "" Then
                    aBMsgBox("Archiv-Datei '{Info1}' konnte nicht geladen " &
                                 "werden!", getName(datei, "\"))
                    Exit Sub
                End If
                '//Name ermitteln:
                If info = "" Then
                    ' saveDatei has no extension at this point; each branch below adds the
                    ' extension it needs.
                    saveDatei = cutExtension(datei)
                Else
                    saveDatei = Trim(cutName(datei, "\") & "\" & checkFileName(info))
                End If
                ' IsChecked is nullable, so an undetermined state falls to Case Else and is
                ' handled like unchecked.
                Select Case chkPDFFormat.IsChecked
                    Case True
                        '//PDF-Datei:
                        pdfDatei = saveDatei & ".pdf"
                        '//Format der Datei prüfen:
                        Select Case getExtension(datei)
                            ' Option Compare Text makes these extension matches case-insensitive,
                            ' so "DOCX" also matches.
                            Case "doc", "docm", "docx", "rtf", "txt"
                                '//Info:
                                showInfo("Word-Dokument in PDF-Format konvertieren: " & kurzinfo)
                                '//Word starten:
                                actWordDokument = openWordDokument(actWordApp, datei, False, False, actWordAppExit)
                                If actWordDokument Is Nothing Then Exit Sub
                                '//As-PDF speichern:
                                If Not saveWordAsPDF(actWordDokument, pdfDatei) Then
                                    aBMsgBox("PDF-Export wird von Ihrer Office-Version nicht " _
                                                 & "unterstützt. Sie benötigen mindestens Office " _
                                                 & "2010 oder 2007 mit PDF-Plugin.")
                                    Exit Sub
                                End If
                                '//Dokument schließen:
                                CType(actWordDokument, Word._Document).Close(False)
                                actWordDokument = Nothing
                                datei = pdfDatei

                            ' Same flow as the Word branch, using the Excel objects, whose exit
                            ' flag is checked after the loop.
                            Case "xls", "xlsx", "xlsm"
                                '//Info:
                                showInfo("Excel-Dokument in PDF-Format konvertieren: " & kurzinfo)
                                '//Excel starten:
                                actExcel = openExcelDokument(actExcelApp, datei, False, False, actExcelAppExit)
                                If actExcel Is Nothing Then Exit Sub
                                '//As-PDF speichern:
                                If Not saveExcelAsPDF(actExcel, pdfDatei) Then
                                    aBMsgBox("PDF-Export wird von Ihrer Office-Version nicht unterstützt. Sie benötigen mindestens Office 2010 oder 2007 mit PDF-Plugin.")
                                    Exit Sub
                                End If
                                '//Dokument schließen:
                                actExcel.Close(False)
                                actExcel = Nothing
                                datei = pdfDatei

                            ' Already a PDF, so it only needs renaming to the target name; an
                            ' existing file with that name is deleted first. If the rename fails,
                            ' the original path is still collected.
                            Case "pdf"
                                '//Benennen:
                                If pdfDatei <> datei Then
                                    '//Umbenennen:
                                    If ModulDatei.existDatei(pdfDatei) Then
                                        Call ModulDatei.deleteFile(pdfDatei, True)
                                    End If
                                    If ModulDatei.renameFile(datei, pdfDatei, True) Then
                                        datei = pdfDatei
                                    End If
                                End If
                            ' Other formats cannot be converted, so they keep their extension and
                            ' only get the target name.
                            Case Else
                                '//Namen prüfen:
                                saveDatei = saveDatei & "." & getExtension(datei)
                                If saveDatei <> datei Then
                                    '//Umbenennen:
                                    If ModulDatei.existDatei(saveDatei) Then
                                        Call ModulDatei.deleteFile(saveDatei, True)
                                    End If
                                    If ModulDatei.renameFile(datei, saveDatei, True) Then
                                        datei = saveDatei
                                    End If
                                End If

                        End Select
                        '//Kennwort:
                        If getExtension(datei) = "pdf" And
                            txtPDFKennwort.Password <> "" And Not actPdfImmerOhneKennwort Then
                            '//Prüfung:
                            If checkPDF(datei) Then
                                '//Kennwortschutz:
                                If Not SetLockPDF(datei, txtPDFKennwort.Password) Then
                                    aBMsgBox("Die PDF-Datei '{Info1}' konnte nicht " _
                                                 & "kennwortgeschützt werden", getName(datei, "\"))
                                End If
                            End If
                        End If

                    ' Without PDF conversion every file keeps its format and is renamed to the
                    ' target name plus its own extension. For example, an .xlsx file stays .xlsx.
                    Case Else
                        '//Datei:
                        saveDatei = saveDatei & "." & getExtension(datei)
                        If saveDatei <> datei Then
                            '//Umbenennen:
                            If ModulDatei.existDatei(saveDatei) Then
                                Call ModulDatei.deleteFile(saveDatei, True)
                            End If
                            If ModulDatei.renameFile(datei, saveDatei, True) Then
                                datei = saveDatei
                            End If
                        End If
                End Select
                '//Datei aufnehmen:
                ret.Add(datei)

            Next

            '//Office schließen:
            If actWordApp IsNot Nothing And actWordAppExit Then
                actWordApp.Quit(False)
            End If
            If actExcelApp IsNot Nothing And actExcelAppExit Then
                actExcelApp.Quit()
            End If
            '//Info löschen:
            showInfo("")
            '//Tabelle übernehmen:
            actAnlagen = ret
            '//Schließen:
            Me.Close()
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    Private Function checkPDF(datei As String) As Boolean

        Dim ret As Boolean = False

        Try
            ret = True
        Catch ex As UnauthorizedAccessException

            '//Keine Zugangsberechtigung.
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Refresh is called so the status text shows while the OK loop is still running.
    ''' </summary>
    Private Sub showInfo(info As String)
        Try
            '//Info anzeigen:
            StatusZeile.Content = info
            Me.StatusZeile.Refresh()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' One handler serves Checked and Unchecked on both checkboxes, so any change rebuilds the list
    ''' with the current filter.
    ''' </summary>
    Private Sub ChkShowAll_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkShowAll.Checked, chkShowDoksHauptadressen.Checked, chkShowAll.Unchecked, chkShowDoksHauptadressen.Unchecked
        Try
            '//Liste neu anzeigen:
            updateListe()
        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds an SQL condition from the checkboxes and the record, then either creates the query
    ''' and grid list or updates the existing ones.
    ''' </summary>
    Private Sub updateListe()

        Dim objDef As ClassObjektDefinition
        Dim bedingung As String = ""
        Dim relation As ClassObjektEigenschaft
        Dim abfrage As ClassAbfrage
        Dim IDAdresse As String
        Dim sqlAdresse As String = ""

        Try
            '//Prüfen, ob das Fenster initialisiert ist:
            If Not IsLoaded Then Exit Sub
            '//Definition laden:
            objDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente)
            '//Logik prüfen:
            If objDef Is Nothing Then Exit Sub
            '//Aktuelle Adresse:
            IDAdresse = actZeile.getAdresse
            '//Selektion vorbereiten:
            If chkShowAll.IsChecked Then
                ' Shows all documents of the record's address. Quotes are doubled for SQL, so the
                ' ID O'Neil becomes IDAdresse='O''Neil'.
                bedingung = "IDAdresse='" & Replace(IDAdresse, "'", "''") & "'"
            Else
                '//Relation suchen:
                relation = actZeile.actDefinition.findEigenschaftRelation(objDef)
                If relation Is Nothing Then
                    ' "1=0" matches no rows, so a record type with no relation to documents shows
                    ' an empty list instead of all documents.
                    bedingung = "1=0"
                Else
                    '//Relationsfeld nutzen:
                    bedingung = relation.actRelationNachFeld & "='" & Replace(actZeile.actIDInstanz, "'", "''") & "'"
                End If
            End If
            '//Dokumente zu Hauptadressen einblenden? (3-Stufig):
            If chkShowDoksHauptadressen.IsChecked Then
                '//Hautadressen laden:
                sqlAdresse = getAdressListe(IDAdresse)
                ' OR widens the filter to documents of the address and every main address above
                ' it. For example, the chain A to B gives OR IDAdresse IN ('A','B').
                bedingung = appendBedingung(bedingung, "IDAdresse IN (" _
                                            & sqlAdresse & ")", "OR")
            End If
            '//Zusätzliche Selektion anhängen:
            If actZusatzSelektion <> "" Then bedingung = appendBedingung(bedingung, actZusatzSelektion, "AND")

            '//Abfrage "Tabelle" vorbereiten:
            If actListe Is Nothing Then
                '//Abfrage anlegen:
                abfrage = actApplikationUI.actApplikation.newAbfrage(objDef, ClassAbfrage.abfrageTyp.Selektion,
                                                                        ClassAbfrage.abfrageAuswahl.NurListe, Nothing,
                                                                        bedingung)
            Else
                '//Abfrage laden:
                abfrage = actListe.actAbfrage
                '//Grundselektion übernehmen:
                abfrage.actSelektion.actGrundSelektion = bedingung
            End If
            '//Spalte "IDAdresse" einblenden:
            If chkShowDoksHauptadressen.IsChecked Then
                ' Makes the address column visible, so the user can tell whose address each
                ' document belongs to.
                abfrage.actSelektion.actBedingungen.addBedingung("IDAdresse", 1).actAnzeigen = True
            End If

            '//Liste anzeigen:
            If actListe Is Nothing Then
                '//Liste anzeigen:
                actListe = New ClassTabelleDb(actApplikationUI, abfrage, True, False, 0, False, True, False, True, False, True, False)
                ' The list is added to the grid only once; later calls refresh it in place.
                actGrid.Children.Add(actListe)
            Else
                '//Liste aktualisieren:
                actListe.updateListe(abfrage, True, True)
            End If

        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Follows IDHauptadresse links from the given address upward and returns the quoted IDs as a
    ''' comma list for an SQL IN clause, or an empty string on error.
    ''' </summary>
    Private Function getAdressListe(IDAdresse As String) As String
        Dim col As New Collection
        Dim objDef As ClassObjektDefinition
        Dim hauptAdresse As Object

        getAdressListe = ""

        Try
            '//Zielobjekt laden:
            objDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektAdressen)

            While IDAdresse <> ""
                ' The Collection is keyed by the raw ID, so reaching an address seen before ends
                ' the loop and a circular chain cannot run forever.
                If col.Contains(IDAdresse) Then Exit While
                col.Add("'" & Replace(IDAdresse, "'", "''") & "'", IDAdresse)
                '//nächste Relation lesen:
                hauptAdresse = Nothing
                ' The loop also ends when the lookup fails or returns an empty main address, which
                ' marks the top of the chain.
                If Not actApplikationUI.actApplikation.dlookup(objDef, "IDHauptadresse", IDAdresse, hauptAdresse, Nothing) Then Exit While
                IDAdresse = nzStr(hauptAdresse)
            End While
            '//SQL-Liste generieren:
            getAdressListe = collectionToListe(col, ",")

        Catch ex As Exception
            '//Fehleranzeige:
            showError(ex)
        End Try
    End Function

End Class
