' A WPF window that shows a tree of placeholder entries for an object definition and inserts the
' chosen placeholder, wrapped in braces, into whichever host was passed in through
' vorlageBearbeiten: a Word document, a PDF open in Acrobat, the active Excel cell, or an Outlook
' mail. The constructor copies the host references and builds the tree, with actDefEintrag as its
' root entry. The OK button and double-clicks both lead to selekt. When a host closes, this window
' closes through the dispatcher. In wordBerichtAlt documents, moving the Word selection into a
' single table swaps the root entry to the object definition named in that table's first cell.
' Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports dalteVio
Imports elteTra


Public Class FormularPlatzhalter

    ''' <summary>
    ''' Base definition used to resolve the "Objekt-Feld" and "Relation" table parameters when the
    ''' Word selection changes.
    ''' </summary>
    Private actObjektDefinition As ClassObjektDefinition = Nothing
    ''' <summary>
    ''' Declared WithEvents only to receive WindowSelectionChange; it is set only when a Word
    ''' document was passed in.
    ''' </summary>
    Private WithEvents actWord As Word.Application = Nothing
    Private WithEvents actWordDoku As Word.Document = Nothing
    Private WithEvents actExcelBook As Excel.Workbook = Nothing
    Private WithEvents actOutlookMail As Outlook.MailItem = Nothing
    Private actPdfDoku As Acrobat.CAcroAVDoc
    ''' <summary>
    ''' Selection tracking runs only when this equals wordBerichtAlt.
    ''' </summary>
    Private actDokuTyp As ModulWord.typWordDokument
    Private actApplikationUI As ClassApplikationUI

    Private WithEvents actTw As ClassTreeview
    ''' <summary>
    ''' Root entry of the tree, passed to insertMainPlatzhalter. While it is Nothing, selection
    ''' changes never retarget the list.
    ''' </summary>
    Private actDefEintrag As ClassPlatzhalterEintrag = Nothing

#Region "Windows Events"
    Public Sub New(def As ClassObjektDefinition, vorlageBearbeiten As ClassVorlageBearbeiten, dokuTyp As ModulWord.typWordDokument)
        MyBase.New()

        Try


            Me.InitializeComponent()               'Dieser Aufruf ist für den Designer erforderlich.
            ' The close handler calls this with the same "LetterFields" key but with False in
            ' place of True.
            ModulWindow.checkWindowSize(Me, "LetterFields", True, True, 0)

            actObjektDefinition = def

            actApplikationUI = vorlageBearbeiten.actApplikationUI
            actWordDoku = vorlageBearbeiten.actWordDoku
            If Not actWordDoku Is Nothing Then
                actWord = actWordDoku.Application
            End If
            actExcelBook = vorlageBearbeiten.actExcelBook
            actOutlookMail = vorlageBearbeiten.actOutlookMail
            actPdfDoku = vorlageBearbeiten.actPdfDoku

            actDokuTyp = dokuTyp

            actTw = New ClassTreeview(actApplikationUI.actStyleset)
            actTw.BorderBrush = Brushes.Transparent

            ModulPlatzhalterEintrag.insertMainPlatzhalter(actApplikationUI, def, actTw, actDefEintrag)

            ' enableMenu runs after the tree is attached, so OK starts disabled until a usable
            ' entry is selected.
            actScrollViewer.Content = actTw
            enableMenu()

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub FormularTabelleAuswählen_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ModulWindow.checkWindowSize(Me, "LetterFields", False, True, 0)
            ' Setting WithEvents fields to Nothing detaches their handlers, so closed hosts no
            ' longer call into this window.
            actWord = Nothing
            actWordDoku = Nothing
            actExcelBook = Nothing
            actOutlookMail = Nothing
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            ModulWindow.openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "formInsertPlaceholder")
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub
#End Region

#Region "Control Events"
    Private Sub btnOK_Click() Handles btnOk.Click
        Try
            selekt()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub enableMenu()
        Try
            Dim def As ClassPlatzhalterEintrag = CType(actTw.SelectedItem, ClassPlatzhalterEintrag)
            ' An entry with an empty placeholder, such as a grouping node, leaves OK disabled.
            btnOk.IsEnabled = Not def Is Nothing AndAlso def.actPlatzhalter <> ""

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub actTw_MouseDoubleClick() Handles actTw.MouseDoubleClick
        Try
            Dim def As ClassPlatzhalterEintrag = CType(actTw.SelectedItem, ClassPlatzhalterEintrag)
            ' Double-clicking a node that has children does not insert anything. Only leaf entries
            ' trigger selekt.
            If def Is Nothing OrElse def.itemsCount > 0 Then Exit Sub

            selekt()

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub
    Private Sub actTw_SelectedItemChanged() Handles actTw.SelectedItemChanged
        Try
            enableMenu()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' The Word Close, Excel BeforeClose and Outlook Close events all close this form. Cancel is
    ''' never set, so the host still closes.
    ''' </summary>
    Private Sub actWordDoku_Quit() Handles actWordDoku.Close
        Try
            closeForm()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub


    Private Sub actExcelBook_BeforeClose(ByRef Cancel As Boolean) Handles actExcelBook.BeforeClose
        Try
            closeForm()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub actOutlookMail_Close(ByRef Cancel As Boolean) Handles actOutlookMail.Close
        Try
            closeForm()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub closeForm()
        Try
            ' COM events can arrive on a thread other than the window's, so Close is marshalled to
            ' the window's UI thread.
            Dispatcher.Invoke(Sub() Close())
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub selekt()
        Try
            Dim def As ClassPlatzhalterEintrag = CType(actTw.SelectedItem, ClassPlatzhalterEintrag)
            If def Is Nothing Then Exit Sub

            Dim result As String = def.actPlatzhalter
            If result = "" Then Exit Sub

            ' For example, a placeholder Name becomes {Name}.
            result = "{" + result + "}"

            ' The hosts are tried in the order Word, PDF, Excel, Outlook. Only the first one that
            ' is not Nothing receives the text.
            If Not actWordDoku Is Nothing Then
                actWordDoku.Application.Selection.TypeText(result)
                actWordDoku.Activate()
            ElseIf Not actPdfDoku Is Nothing Then
                ' Acrobat gets no direct insertion. The user pastes the text from the clipboard
                ' into the form field.
                Clipboard.SetText(result)
                aBMsgBox("Der Platzhalter wurde in die Zwischenablage kopiert. Acrobat wird nun aktiviert. Fügen Sie den Platzhalter dann mit STRG+V als Standardwert des Formularfeldes ein.")
                actPdfDoku.BringToFront()
            ElseIf Not actExcelBook Is Nothing Then
                Try
                    ' The text is appended to the cell's current value, so a cell holding "Dear "
                    ' becomes "Dear {Name}". Only a COMException shows the reselect hint; any
                    ' other error reaches the outer handler.
                    actExcelBook.Application.ActiveCell.Value = nzStr(actExcelBook.Application.ActiveCell.Value) + result
                Catch ex As System.Runtime.InteropServices.COMException
                    aBMsgBox("Platzhalter konnte nicht eingefügt werden. Wählen Sie die entsprechende Zelle in Excel neu aus.")
                End Try

            ElseIf Not actOutlookMail Is Nothing Then

                ' The mail inspector's Word editor receives the text. If there is no editor, the
                ' code falls back to the clipboard.
                Dim wDoc As Word.Document = CType(actOutlookMail.GetInspector.WordEditor, Word.Document)
                If Not wDoc Is Nothing Then
                    wDoc.Application.Selection.TypeText(result)

                Else
                    Clipboard.SetText(result)
                    aBMsgBox("Der Platzhalter wurde in die Zwischenablage kopiert. Outlook wird nun aktiviert. Fügen Sie diesen dann mit STRG+V ein.")


                End If
            End If

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

#End Region

    Private Sub actWord_WindowSelectionChange(ByVal Sel As Word.Selection) Handles actWord.WindowSelectionChange
        Dim def As ClassObjektDefinition = Nothing
        Try

            ' Only one table may be selected, because the parameters are read from its first cell.
            If actDokuTyp <> ModulWord.typWordDokument.wordBerichtAlt Then Exit Sub
            If Sel.Tables.Count <> 1 Then Exit Sub

            Dim para As ClassParameter = ModulWord.getWordPara(Sel.Tables.Item(1).Cell(1, 1))

            Dim objektDefName As String = nzStr(para.getPara("", "Formular", dbFeldTyp.typText, Nothing))
            Dim feldRelationsName As String = nzStr(para.getPara("", "Objekt-Feld", dbFeldTyp.typText, Nothing))
            Dim feldRelationsPlatzhalter As String = nzStr(para.getPara("", "Relation", dbFeldTyp.typText, Nothing))

            ' The parameters take precedence in the order Formular, Objekt-Feld, Relation. The
            ' first non-empty one decides the definition.
            If objektDefName <> "" Then
                def = findObjektDefinitionName(actApplikationUI, objektDefName)
            ElseIf feldRelationsName <> "" Then
                ' This chain assumes findEigenschaftPlatzhalter finds a match. Any exception goes
                ' to showError and the list stays unchanged.
                def = actObjektDefinition.findEigenschaftPlatzhalter(feldRelationsName).getUnterObjektDefinition(Nothing)
            ElseIf feldRelationsPlatzhalter <> "" Then

                Dim actRelationen As Collection = ModulWord.getRelationen(para, actObjektDefinition)
                ' The first resolved relation wins. The raw Relation text is used only when
                ' getRelationen returns nothing.
                If actRelationen.Count > 0 Then
                    def = CType(actRelationen(1), ClassRelation).actRelationsDefinition
                Else
                    ' Only the text before the first ";" is used as the definition name, so "A;B"
                    ' looks up "A".
                    Dim pos As Integer = InStr(feldRelationsPlatzhalter, ";")
                    Dim unterPlatzhalter As String
                    If pos = 0 Then
                        unterPlatzhalter = feldRelationsPlatzhalter
                    Else
                        unterPlatzhalter = Strings.Left(feldRelationsPlatzhalter, pos - 1)
                    End If
                    def = findObjektDefinitionName(actApplikationUI, unterPlatzhalter)
                End If

            End If

            ' The rebuild is skipped when the definition is unchanged, so moving within the same
            ' table does not reset the tree.
            If Not def Is Nothing And Not actDefEintrag Is Nothing Then
                If def Is actDefEintrag.actDef Then
                Else
                    ' This event comes from Word, so the update runs on the entry's UI thread.
                    actDefEintrag.Dispatcher.Invoke(Sub() updatePlatzhlaterListe(def))
                End If
            End If


        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Private Sub updatePlatzhlaterListe(def As ClassObjektDefinition)
        Try
            actDefEintrag.header = def.actBezeichnung
            ' The entry is collapsed and emptied before the new definition is assigned, then
            ' expanded and focused again.
            actDefEintrag.IsExpanded = False
            actDefEintrag.items.Clear()
            actDefEintrag.actDef = def

            actDefEintrag.IsExpanded = True
            actDefEintrag.Focus()

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the definition's system_ID by name in the object-objects definition, restricted by
    ''' the version selection. Returns Nothing when there is no match, the ID is empty, or an error
    ''' occurs.
    ''' </summary>
    Private Function findObjektDefinitionName(applikationUI As ClassApplikationUI, name As String) As ClassObjektDefinition
        Dim result As ClassObjektDefinition = Nothing
        Dim recID As Object = Nothing
        Dim system_ID As String
        Dim selString As String
        Try
            Dim def As ClassObjektDefinition = applikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektObjekte, True)
            ' Single quotes are doubled so names such as O'Neil stay inside the SQL string literal
            ' as 'O''Neil'.
            selString = "name='" + Replace(name, "'", "''") + "' AND " + ModulDatenordnerServer.getVersionsSelektion("")

            If applikationUI.actApplikation.dlookupSel(def, "system_ID", selString, recID) = False Then Exit Function

            system_ID = nzStr(recID)
            If system_ID = "" Then Exit Function

            result = applikationUI.actApplikation.getObjektDefinition(system_ID, True)
        Catch ex As Exception
            showError(ex, 0)
        End Try

        Return result
    End Function

    Private Sub actScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles actScrollViewer.PreviewMouseWheel
        Try

            ' Handling the event here keeps the inner tree from consuming the wheel. The offset
            ' moves by the raw delta, so one downward notch of -120 scrolls 120 units down.
            e.Handled = True
            actScrollViewer.ScrollToVerticalOffset(actScrollViewer.VerticalOffset - e.Delta)

        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub
End Class
