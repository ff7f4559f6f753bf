' Drives a three-step PDF workflow. dokumenteAuswählen lets the user pick a record's attachments,
' and dokumenteSortieren lets them order those files. pdfErstellen then appends every page of each
' file, in collection order, into one new document that is saved and can be locked with a
' password. Each step returns Nothing or an empty string when the user cancels or an error is
' shown, so callers must check the result before passing it on. ClassSortierungsEintrag is the
' listbox entry used by the sorting dialog.
Option Compare Text

Imports elteTra
Imports System.Windows.Controls
Imports System.Windows
Imports dalteVio
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports System.Windows.Forms

Public Class ClassPDFErstellung

    Public Function dokumenteAuswählen(ByVal applikationUI As ClassApplikationUI, bezugRecord As ClassObjektRecord, Optional zusatzFilterDokumentenAuswahl As String = "") As Collection
        dokumenteAuswählen = Nothing

        Try
            Dim formDokumentAuswahl As FormularAnlagenAuswahl

            formDokumentAuswahl = New FormularAnlagenAuswahl(applikationUI, bezugRecord, True, zusatzFilterDokumentenAuswahl)
            formDokumentAuswahl.ShowInTaskbar = True
            ' The selection dialog is registered as the application window only when none is set
            ' yet; an existing window is kept.
            If applikationUI.actWindow Is Nothing Then applikationUI.actWindow = formDokumentAuswahl
            elteTra.ModulDialoge.openForm(formDokumentAuswahl, Nothing, True)

            ' actAnlagen is read after the modal dialog returns and stays Nothing if the user
            ' cancelled.
            If Not formDokumentAuswahl.actAnlagen Is Nothing Then
                dokumenteAuswählen = formDokumentAuswahl.actAnlagen
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function dokumenteSortieren(ByVal dokumente As Collection) As Collection
        dokumenteSortieren = Nothing

        Try
            Dim formDokumentSortierung As FormularPDFSortierung

            ' A single document needs no ordering, so the same collection comes back without
            ' showing the dialog; a Nothing collection throws on Count, ends in showError, and the
            ' result is Nothing.
            If dokumente.Count = 1 Then
                dokumenteSortieren = dokumente
                Exit Function
            End If

            formDokumentSortierung = New FormularPDFSortierung(dokumente)
            elteTra.ModulDialoge.openForm(formDokumentSortierung, Nothing, True)

            If Not formDokumentSortierung.actAnlagen Is Nothing Then
                dokumenteSortieren = formDokumentSortierung.actAnlagen
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function pdfErstellen(ByVal pdfs As Collection, ByVal pdfKennwort As String, Optional zielDatei As String = "") As String
        Dim output As PdfDocument = Nothing

        pdfErstellen = ""

        Try
            ' Nothing or empty input returns "" without creating a file.
            If pdfs Is Nothing OrElse pdfs.Count = 0 Then Exit Function

            output = New PdfDocument()
            For Each pdf As String In pdfs
                ' Pages can only be copied into another document from a source opened in Import
                ' mode. Appending file by file keeps the output in collection order.
                Dim input As PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(pdf, PdfDocumentOpenMode.Import)

                ' If a file yields no document, nothing is saved and "" is returned.
                If input Is Nothing Then Exit Function

                For Each seite As PdfPage In input.Pages
                    output.AddPage(seite)
                Next
            Next

            ' ------------------------------------------------------------------------
            ' Wenn gewünschtes Zielverzeichnis nicht mitgeliefert wurde muss gefragt werden:
            If zielDatei = "" Then
                ' The user picks the target path, and cancelling returns "" without saving.
                zielDatei = elteTra.ModulDialoge.DateiAuswahl(True, "Speicherort für das PDF wählen", "", "", "PDF-Dateien (*.pdf)|*.pdf", 0, True, Nothing)

                If zielDatei = "" Then Exit Function
            End If

            output.Save(zielDatei)
            output.Close()

            ' -------------------------------------------------------------------
            ' Kennwortsperre einrichten, wenn gewünscht:
            If pdfKennwort <> "" AndAlso Not SetLockPDFNew(zielDatei, pdfKennwort) Then
                aBMsgBox("Die PDF-Datei '{Info1}' konnte nicht kennwortgeschützt werden", ModulDatei.getName(zielDatei, "\"), "", "", False, MessageBoxImage.None, False)
            End If

            ' =================
            ' Rückgabewerte
            ' -----------------
            pdfErstellen = zielDatei
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Closes the merged document even when an exception occurred before the explicit
            ' Close.
            If Not output Is Nothing Then output.Close()
        End Try
    End Function
End Class

Public Class ClassSortierungsEintrag
    Inherits ListBoxItem

    Public actDatei As String

    ''' <summary>
    ''' The list shows the name from getName with its extension cut off, while actDatei keeps the
    ''' full path that btnOk_Click hands back.
    ''' </summary>
    Public Sub New(datei As String)

        Try
            actDatei = datei
            Content = cutExtension(getName(datei, "\"))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
