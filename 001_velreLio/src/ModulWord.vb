' Drives Word through COM to open documents, fill placeholders in braces with record data, and
' export the result. wordPlatzhalterErsetzen is the entry point for filling: it lifts document
' protection, runs berichtErzeugen, then walks every chain of story ranges through
' wordRangePlatzhalterErsetzen. That function finds each {...} token and passes it to
' wordPlatzhalterSetzen, which inserts text or a picture. IF fields are refreshed last, and
' protection is restored. For e-mail and fax documents, setMailFax captures the recipient address
' or number from the inserted values into the ByRef mail and fax strings.
Option Compare Text
Imports System.Windows.Forms
Public Module ModulWord
    ''' <summary>
    ''' Decides which values setMailFax captures and whether the old report data step runs.
    ''' </summary>
    Public Enum typWordDokument
        wordStandard = 1
        wordFax = 2
        wordEMail = 3
        wordBerichtAlt = 4
    End Enum
    Public Function getRunningWordApplication() As Word.Application
        Dim wordObj As Word.Application = Nothing
        Try
            ' GetActiveObject throws a COMException when no Word instance is registered; that case
            ' stays silent and the function returns Nothing.
            wordObj = CType(System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application"), Word.Application)
        Catch ex As System.Runtime.InteropServices.COMException
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return wordObj
    End Function
    ''' <summary>
    ''' Opens datei in the running Word (or a new one, then neuGestartet is True). Twin of ModulExcel.openExcelDokument.
    ''' </summary>
    Public Function openWordDokument(ByRef wordApp As Word.Application, ByVal datei As String, Optional ByVal wordVisible As Boolean = True, Optional ByVal flagReadOnly As Boolean = False, Optional ByRef neuGestartet As Boolean = False) As Word.Document
        Dim wordDoku As Word.Document = Nothing
        Try
            If wordApp Is Nothing Then
                wordApp = getRunningWordApplication()
                ' A running instance is reused only if its visibility already matches the request,
                ' so a hidden request never hides a visible Word that is already open.
                If wordApp Is Nothing OrElse wordApp.Visible <> wordVisible Then
                    wordApp = New Word.Application
                    neuGestartet = True
                End If
            End If
            wordDoku = CType(wordApp.Documents.Open(datei, [ReadOnly]:=flagReadOnly), Word.Document)
            If wordVisible Then
                wordApp.Visible = True
                wordApp.WindowState = Word.WdWindowState.wdWindowStateMaximize
                wordDoku.Activate()
            Else
                wordApp.Visible = False
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
            ' Only an instance started here is quit on failure; one that was already running stays
            ' open. The function then returns Nothing.
            If neuGestartet AndAlso wordApp IsNot Nothing Then wordApp.Quit()
        End Try
        Return wordDoku
    End Function
    Friend Function showWordEnvelope(ByVal wordObj As Word.Application, ByVal mailAddress As String) As Boolean
        Try
            ' Showing the envelope adds the mail header to the document; when the caret is in it,
            ' the address is typed as keystrokes and the caret moves one place left. On an
            ' exception the function returns False.
            wordObj.ActiveWindow.EnvelopeVisible = True
            If wordObj.FocusInMailHeader = True Then
                If mailAddress <> "" Then
                    SendKeys.SendWait(mailAddress)
                    SendKeys.SendWait("{LEFT}")
                End If
            End If
            Return True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
    Public Function wordPlatzhalterErsetzen(ByVal platzhalterObj As dalteVio.ClassPlatzhalterErsetzen, ByVal zeileOrg As dalteVio.ClassObjektRecord, ByVal zeileAlternative As dalteVio.ClassObjektRecord, ByVal wordDokuErg As Word.Document, ByVal wordDokuDef As Word.Document, ByVal typ As typWordDokument, ByRef mail As String, ByRef fax As String) As Boolean
        Dim erg As Boolean = False
        Dim pt As Word.WdProtectionType = Word.WdProtectionType.wdNoProtection
        Try
            pt = wordDokuErg.ProtectionType
            If pt <> Word.WdProtectionType.wdNoProtection Then
                wordDokuErg.Unprotect()
                wordDokuErg.Range(0, 0).Select()
            End If


            ' A False from any step exits with erg False; Finally still restores screen updating
            ' and protection.
            If berichtErzeugen(wordDokuErg, platzhalterObj.actApplikation, zeileOrg, zeileAlternative) = False Then Exit Function

            ' StoryRanges yields only the first story of each kind; linked stories, such as the
            ' headers and footers of later sections, are reached through NextStoryRange.
            For Each rng As Word.Range In wordDokuErg.StoryRanges
                If wordRangePlatzhalterErsetzen(rng, platzhalterObj, zeileOrg, zeileAlternative, typ, mail, fax) = False Then Exit Function

                Do Until rng.NextStoryRange Is Nothing
                    rng = rng.NextStoryRange
                    If wordRangePlatzhalterErsetzen(rng, platzhalterObj, zeileOrg, zeileAlternative, typ, mail, fax) = False Then Exit Function
                Loop
            Next
            ' The old report format also copies data from the definition document after the
            ' placeholders are set.
            If typ = typWordDokument.wordBerichtAlt Then
                If ModulBericht_ALT.berichtsDatenEinfügen(wordDokuDef, wordDokuErg, platzhalterObj, zeileOrg, zeileAlternative) = False Then Exit Function
            End If
            ' For each unlocked IF field with an empty result, the placeholders in its field code
            ' are substituted, and Update then recomputes the result.
            For Each field As Word.Field In wordDokuErg.Fields
                Select Case field.Type
                    Case Word.WdFieldType.wdFieldIf
                        If field.Result.Text = "" And Not field.Locked Then
                            If platzhalterObj.platzhalterErsetzenText(field.Code.Text, field.Code.Text, zeileOrg, zeileAlternative, Nothing, False, True) = False Then Exit Function
                            field.Update()
                        End If
                End Select
            Next
            erg = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        Finally
            ' Screen updating is switched back on whether or not filling succeeded.
            wordDokuErg.Application.ScreenUpdating = True
            Try
                ' Protection is reapplied with the original type only if the document is still
                ' unprotected; the second argument keeps form field contents from being reset. A
                ' failure here turns the whole result into False.
                If pt <> Word.WdProtectionType.wdNoProtection AndAlso wordDokuErg.ProtectionType = Word.WdProtectionType.wdNoProtection Then wordDokuErg.Protect(pt, True)
            Catch ex As Exception
                elteTra.ModulMeldung.showError(ex, 0, "")
                erg = False
            End Try
        End Try
        Return erg
    End Function
    Public Function wordRangePlatzhalterErsetzen(ByVal range As Word.Range, ByVal platzhalterObj As dalteVio.ClassPlatzhalterErsetzen, ByVal zeileOrg As dalteVio.ClassObjektRecord, ByVal zeileAlternative As dalteVio.ClassObjektRecord, ByVal typ As typWordDokument, ByRef mail As String, ByRef fax As String) As Boolean
        Dim erg As Boolean = False
        Dim oldStart As Integer = 0
        Try
            Dim ausdruck As String
            With range.Find
                .ClearFormatting()
                ' Wildcard pattern for a token in braces, e.g. {Kunde.Name}; with MatchWildcards
                ' the escaped braces are literals and * matches the text between them.
                .Text = "\{*\}"
                .Replacement.Text = ""
                .Forward = True
                ' wdFindContinue lets the search wrap to the start of the story; the oldStart
                ' check ends the loop once a match lies before the previous one.
                .Wrap = Word.WdFindWrap.wdFindContinue
                .Format = False
                .MatchCase = False
                .MatchWholeWord = False
                .MatchWildcards = True
                .MatchSoundsLike = False
                .MatchAllWordForms = False
                Do While .Execute()
                    If range.Start < oldStart Then Exit Do
                    oldStart = range.Start

                    ' Execute has moved range onto the match and the outer braces are stripped:
                    ' {Name} has length 6, so Mid(text, 2, 4) gives Name.
                    ausdruck = Mid(range.Text, 2, Len(range.Text) - 2)
                    ' A user handler gets the first chance; the default substitution runs only if
                    ' it returns False. Any failure of the substitution ends the range with False.
                    If platzhalterObj.raiseUserPlatzhalterWord(ausdruck, range, zeileOrg, zeileAlternative) = False Then
                        If wordPlatzhalterSetzen(range, ausdruck, platzhalterObj, zeileOrg, zeileAlternative, typ, mail, fax) = False Then Exit Function
                    End If
                Loop
            End With

            erg = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return erg
    End Function
    Public Function wordPlatzhalterSetzen(ByVal range As Word.Range, ByVal ausdruck As String, ByVal platzhalterObj As dalteVio.ClassPlatzhalterErsetzen, ByVal zeile As dalteVio.ClassObjektRecord, ByVal zeileAlternative As dalteVio.ClassObjektRecord, ByVal typ As typWordDokument, ByRef mail As String, ByRef fax As String, Optional ByVal datentyp As elteTra.ModulDatentypen.dbFeldTyp = elteTra.ModulDatentypen.dbFeldTyp.typText) As Boolean
        Dim erg As Boolean = False
        Try
            Dim wert As String = ""
            Dim bildPfad As String = ""
            Dim pz As dalteVio.ClassPlatzhalterZelle = Nothing
            ' Resolves the expression to its text and, where found, the cell it came from; pz can
            ' stay Nothing. vbCr is passed, matching Word's paragraph mark.
            If platzhalterObj.getPlatzhalterStr(ausdruck, wert, zeile, zeileAlternative, pz, True, vbCr) = False Then Exit Function
            ' For picture cells the token text is erased and the picture is inserted at that spot
            ' as an inline shape, not linked and saved with the document. Start += 1 steps past
            ' the one-character shape so the next search begins after it. An empty path just
            ' leaves the token erased.
            If pz IsNot Nothing AndAlso pz.istBild Then
                range.Text = ""
                bildPfad = dalteVio.ModulPlatzhalter.getBildDateiPfad(platzhalterObj.actApplikation, elteTra.ModulDatentypenSystem.nzStr(pz.getValue()))

                If bildPfad <> "" Then
                    Dim o As Object = range
                    range.Document.InlineShapes.AddPicture(bildPfad, False, True, o)
                    range.Start += 1
                End If
            Else
                ' Values with a data type other than text are formatted through dataToString
                ' before insertion.
                If datentyp <> elteTra.ModulDatentypen.dbFeldTyp.typText Then
                    wert = elteTra.ModulDatentypen.dataToString(wert, datentyp, True, False)
                End If
                range.Text = wert
                ' Collapsing the range to its end makes the next Find continue after the inserted
                ' value instead of inside it.
                range.Start = range.End
                setMailFax(typ, ausdruck, mail, fax, wert)
            End If

            erg = True
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return erg
    End Function
    Public Sub setMailFax(ByVal typ As typWordDokument, ByVal ausdruck As String, ByRef mail As String, ByRef fax As String, ByVal daten As String)
        Try
            Select Case typ
                Case typWordDokument.wordEMail
                    ' A name containing mail takes the value if none is captured yet, and always
                    ' if the name has no dot. After {Kunde.EMail} sets mail, a later {Kunde.Mail2}
                    ' leaves it as it is, but a later {EMail} overwrites it.
                    If InStr(ausdruck, "mail", CompareMethod.Text) <> 0 And (mail = "" Or InStr(ausdruck, ".", CompareMethod.Text) = 0) Then mail = daten
                Case typWordDokument.wordFax
                    ' Fax numbers follow the same rule for names that contain fax.
                    If InStr(ausdruck, "fax", CompareMethod.Text) <> 0 And (fax = "" Or InStr(ausdruck, ".", CompareMethod.Text) = 0) Then fax = daten
            End Select
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Sub activateWord(ByVal wordDoku As Word.Document)
        Try
            ' Minimizing first and maximizing after Activate leaves Word visible and maximized,
            ' showing the given document.
            wordDoku.Application.WindowState = Word.WdWindowState.wdWindowStateMinimize
            wordDoku.Application.Visible = True
            wordDoku.Activate()
            wordDoku.Application.WindowState = Word.WdWindowState.wdWindowStateMaximize
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Function getWordPara(ByVal wordZelle As Word.Cell) As elteTra.ClassParameter
        Dim erg As elteTra.ClassParameter = Nothing
        Try
            ' Word separates paragraphs in cell text with a bare CR; replacing each with CR LF
            ' gives the parameter text CR LF line ends.
            Dim paraStr As String = Replace(wordZelle.Range.Text, Chr(13), Chr(13) & Chr(10))
            erg = New elteTra.ClassParameter(paraStr, "")
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return erg
    End Function
    Public Function getRelationen(ByVal para As elteTra.ClassParameter, ByVal def As elteTra.ClassObjektDefinition) As Collection
        Dim relationen As New Collection
        Dim erg As New Collection
        Dim c As Collection
        Try
            ' Relation holds relation keys separated by ';'; the same Selektion and Sortierung
            ' apply to each of them.
            c = elteTra.ModulSonstiges.listeToCollection(elteTra.ModulDatentypenSystem.nzStr(para.getPara("", "Relation", elteTra.ModulDatentypen.dbFeldTyp.typText, Nothing)), ";", False, elteTra.ModulDatentypen.dbFeldTyp.typText, True)
            Dim sel As String = elteTra.ModulDatentypenSystem.nzStr(para.getPara("", "Selektion", elteTra.ModulDatentypen.dbFeldTyp.typText, Nothing))
            Dim order As String = elteTra.ModulDatentypenSystem.nzStr(para.getPara("", "Sortierung", elteTra.ModulDatentypen.dbFeldTyp.typText, Nothing))
            For Each relKB As String In c
                Dim srelDef As elteTra.ClassObjektDefinition = Nothing

                ' Keys that match no relation, including in derived definitions, are skipped.
                Dim rel As elteTra.ClassObjektEigenschaft = dalteVio.ModulObjektDefinitionEx.findRelationInclAbleitungen(def, relKB, srelDef)
                If rel IsNot Nothing Then
                    ' Collection.Add with key relKB throws on a repeated key; erg is assigned only
                    ' after the loop, so any error returns an empty collection rather than a
                    ' partial one.
                    relationen.Add(New ClassRelation(order, sel, relKB, rel, srelDef), relKB)

                End If
            Next
            erg = relationen
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function
    Public Function saveWordAsPDF(ByVal wordDoku As Word.Document, ByVal pdfDatei As String) As Boolean
        Dim erg As Boolean = False
        Try
            ' Late-bound call through CObj; any error is swallowed and shows only as a False
            ' result.
            CObj(wordDoku).ExportAsFixedFormat(pdfDatei, 17)
            erg = True
        Catch
        End Try
        Return erg
    End Function
End Module
