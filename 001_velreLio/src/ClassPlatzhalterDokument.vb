' Produces a working copy of a template file with its placeholders filled in. The Word, Excel and
' Outlook instances are created only when first needed, reused on later calls and shut down by
' free. platzhalterErsetzen copies the template into a fresh GUID folder under the application's
' temp folder. For Word formats it then opens the copy, fills it through wordPlatzhalterErsetzen,
' saves it as a document or as a PDF and returns that path; Excel and Outlook files are only
' copied here. Option Compare Text makes the extension cases match regardless of case.
Option Compare Text
Imports dalteVio
Imports elteTra

Public Class ClassPlatzhalterDokument
    Private actWord As Word.Application
    Private actExcel As Excel.Application
    Private actOutlook As Outlook.Application
    ''' <summary>
    ''' When True, filled Word documents are saved as PDF instead of in their own format.
    ''' </summary>
    Private actWordExcelNachPDFKonvertieren As Boolean

    Sub New(ByVal wordExcelNachPDFKonvertieren As Boolean)
        Try
            actWordExcelNachPDFKonvertieren = wordExcelNachPDFKonvertieren
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Quits each application that was started, with Word told not to save, and releases its COM
    ''' object.
    ''' </summary>
    Public Sub free()
        Try
            If actWord IsNot Nothing Then
                actWord.Quit(False)
                releaseComObject(actWord)
            End If
            If actExcel IsNot Nothing Then
                actExcel.Quit()
                releaseComObject(actExcel)
            End If
            If actOutlook IsNot Nothing Then
                actOutlook.Quit()
                releaseComObject(actOutlook)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the path of the prepared file, or "" on failure, cancellation or a missing Outlook.
    ''' A document without placeholders returns orgDatei unchanged, with no copy made.
    ''' </summary>
    Public Function platzhalterErsetzen(ByVal platzhalterErsetzung As ClassPlatzhalterErsetzen, ByVal record As ClassObjektRecord, ByVal recordAlternativ As ClassObjektRecord, ByVal orgDatei As String, ByVal typ As ModulArchiv.dokumentTyp) As String
        Dim wordDoku As Word.Document = Nothing
        Dim wordVorlage As Word.Document = Nothing
        platzhalterErsetzen = ""
        Dim docTyp As ModulWord.typWordDokument = Nothing
        Try
            If typ = ModulArchiv.dokumentTyp.dokumentOhnePlatzhalter Then
                platzhalterErsetzen = orgDatei
                Exit Function
            End If
            If typ = ModulArchiv.dokumentTyp.unbekannt Then typ = getVorlagenTyp(orgDatei)
            Dim extension As String = getExtension(orgDatei)
            Select Case extension
                Case "doc", "docx", "docm", "rtf"
                    If actWord Is Nothing Then actWord = New Word.Application
                    docTyp = ModulWord.typWordDokument.wordStandard
                Case "xls", "xlsx", "xlsm"
                    If actExcel Is Nothing Then actExcel = New Excel.ApplicationClass
                Case "msg", "oft"
                    If actOutlook Is Nothing Then actOutlook = getOutlook()
                    If actOutlook Is Nothing Then Exit Function
            End Select
            ' A new GUID folder on every call keeps copies of the same template from colliding.
            Dim tempOrdner As String = platzhalterErsetzung.actApplikation.getTempApplOrdner & "\" & newGUID
            If existOrdner(tempOrdner) = False Then createOrdner(tempOrdner, True)
            Dim tempDateiPfad As String
            ' Mail files get an extra subfolder named after the record instance, for example
            ' "<guid folder>\42\Angebot.msg".
            If extension = "msg" Or extension = "oft" Then
                'In diesem Fall IdSatz noch als Unterordner eintragen
                tempDateiPfad = tempOrdner & "\" & record.actIDInstanz
                If existOrdner(tempDateiPfad) = False Then createOrdner(tempDateiPfad, True)
            Else
                tempDateiPfad = tempOrdner
            End If
            Dim editDatei As String = tempDateiPfad & "\" & getName(orgDatei, "\")
            dateiKopieren(orgDatei, editDatei, False, False, False)
            setSchreibschutz(editDatei, False)
            Select Case extension
                Case "doc", "docm", "docx", "rtf"
                    wordDoku = actWord.Documents.Open(editDatei)
                    If wordDoku Is Nothing Then Exit Function
                    ' For old report templates, the template is also opened invisibly. The copy is
                    ' emptied and its window made visible, so that wordPlatzhalterErsetzen can
                    ' rebuild the content from the template.
                    If istAlteBerichtsVorlage(wordDoku) Then
                        docTyp = ModulWord.typWordDokument.wordBerichtAlt
                        wordVorlage = actWord.Documents.Open(FileName:=orgDatei, Visible:=False)
                        If wordVorlage Is Nothing Then Exit Function
                    End If
                    If docTyp = ModulWord.typWordDokument.wordBerichtAlt Then
                        wordDoku.Select()
                        actWord.Selection.Delete()
                        wordDoku.Windows.Item(1).Visible = True
                    End If

                    Dim ersterTermin As String = ""
                    Dim anzahlTermine As String = ""
                    ' On failure the template is closed. On cancellation the copy is closed and
                    ' Word quits; otherwise Word is activated to show the partly filled document.
                    ' Both cases return "".
                    If wordPlatzhalterErsetzen(platzhalterErsetzung, record, recordAlternativ, wordDoku, wordVorlage, docTyp, ersterTermin, anzahlTermine) = False Then
                        If wordVorlage IsNot Nothing Then CType(wordVorlage, Word._Document).Close(False)
                        If platzhalterErsetzung.actAbbruch Then
                            CType(wordDoku, Word._Document).Close(False)
                            actWord.Quit(False)
                        Else
                            activateWord(wordDoku)
                        End If
                        Exit Function
                    End If
                    If wordVorlage IsNot Nothing Then CType(wordVorlage, Word._Document).Close(False)
                    If actWordExcelNachPDFKonvertieren Then
                        ' For example, "Brief.docx" becomes "Brief.pdf" in the same folder, and
                        ' that PDF path is what the method returns.
                        editDatei = cutExtension(editDatei) & ".pdf"
                        saveWordAsPDF(wordDoku, editDatei)
                    Else
                        wordDoku.Save()
                    End If
                    CType(wordDoku, Word._Document).Close(False)
            End Select
            platzhalterErsetzen = editDatei
            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Runs on every exit path, including early exits and exceptions.
            releaseComObject(wordVorlage)
            releaseComObject(wordDoku)
        End Try
    End Function

End Class
