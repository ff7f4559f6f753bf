' Lets the user browse folders through the application's server-side existence and listing calls,
' and pick a file to open or save, or pick a folder. The constructor fills the extension box from
' a pipe-separated filter, sets the starting wildcard and lists the start folder. showOrdnerInhalt
' rebuilds the list and then writes the folder into txtOrdner, which navigation and path building
' read as the current folder. Double-click on a file, Enter in the name box and OK all lead to
' DateiAuswählen, which resolves and checks the path, then stores it in actErgDatei and closes.
' Cancel leaves actErgDatei empty, so an empty result means nothing was chosen.
Option Compare Text


Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports dalteVio
Imports elteTra

Public Class FormularDateiauswahl

    Private actApplikationUI As ClassApplikationUI
    Private actFlagSave As Boolean
    ''' <summary>
    ''' Pattern appended to the folder when files are listed; it comes from the selected filter,
    ''' from a pattern typed into the name box, or falls back to "*.*".
    ''' </summary>
    Private actWildcard As String
    ''' <summary>
    ''' Last file name taken from the list; it is put back into txtDatei after a typed pattern or
    ''' folder name has been handled.
    ''' </summary>
    Private actDateiName As String
    Private actDefaultEndung As String
    Private actFolderSelection As Boolean
    ''' <summary>
    ''' One-based position of the chosen filter; it is written back only when a file (not a folder)
    ''' is accepted.
    ''' </summary>
    Public actFilterIndex As Integer = 0
    Public actErgDatei As String = ""

    Public Sub New(applikationUI As ClassApplikationUI,
                   dialogTitle As String,
                   dateiName As String,
                   dialogFilter As String,
                   filterIndex As Integer,
                   ordner As String,
                   flagSave As Boolean,
                   folderSelection As Boolean,
                   defaultEndung As String
                   )

        ' Dieser Aufruf ist für den Designer erforderlich.
        Try
            InitializeComponent()
            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            ModulWindow.checkWindowSize(Me, "FileDialog", True)
            '
            actApplikationUI = applikationUI
            actFlagSave = flagSave
            actDefaultEndung = defaultEndung
            actDateiName = dateiName
            actFilterIndex = filterIndex
            actFolderSelection = folderSelection
            '
            Title = dialogTitle

            If folderSelection Then
                LabelDateiname.Visibility = Visibility.Hidden
                txtDatei.Visibility = Visibility.Hidden
                comboEndungen.Visibility = Visibility.Hidden
                ' Lowering the bottom margin by 40 lets the list grow into the space left by the
                ' hidden name row.
                actListBox.Margin = New Thickness(actListBox.Margin.Left, actListBox.Margin.Top, actListBox.Margin.Right, actListBox.Margin.Bottom - 40)
            Else
                If dialogFilter <> "" Then
                    ' The filter alternates display name and pattern, e.g. "Text|*.txt|Alle|*.*"
                    ' gives two entries; the Collection is one-based.
                    Dim col As Collection = listeToCollection(dialogFilter, "|")
                    Dim i As Integer = 1
                    ' Each pass consumes a pair, so with five elements the passes start at 1 and 3
                    ' and the unpaired fifth is ignored.
                    While i < col.Count
                        Dim name As String = nzStr(col(i))
                        i += 1
                        Dim endung As String = nzStr(col(i))
                        i += 1
                        Dim endungEintrag = New ClassEndung(name, endung)
                        comboEndungen.Items.Add(endungEintrag)
                    End While
                    If comboEndungen.Items.Count > 0 Then
                        ' An index outside 1..count falls back to the first entry, e.g. 0 or 7
                        ' with three entries selects entry 1.
                        If filterIndex <= 0 Or filterIndex > comboEndungen.Items.Count Then filterIndex = 1
                        comboEndungen.SelectedIndex = filterIndex - 1
                    End If
                End If
            End If

            '
            txtDatei.Text = dateiName
            If comboEndungen.SelectedIndex <> -1 Then
                actWildcard = nzStr(comboEndungen.SelectedValue)
            Else
                ' Without filter entries, and always in folder mode, all files are listed.
                actWildcard = "*.*"
            End If
            showOrdnerInhalt(ordner)
            '
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub FormularDateiauswahl_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' Paired with the call in the constructor; the flag differs between opening and
            ' closing.
            ModulWindow.checkWindowSize(Me, "FileDialog", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            ' An empty result tells the caller the dialog was cancelled.
            actErgDatei = ""
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "fileDialog")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actListBox_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles actListBox.MouseDoubleClick
        Try
            Dim eintrag As ClassOrdnerEintrag = actListBox.SelectedItem
            If eintrag Is Nothing Then Exit Sub
            '
            Select Case eintrag.actTyp
                Case ClassOrdnerEintrag.eintragTyp.ordner
                    ' Built from txtOrdner, which holds the folder last listed successfully.
                    showOrdnerInhalt(txtOrdner.Text & "\" & eintrag.dateiname)
                Case ClassOrdnerEintrag.eintragTyp.zurück
                    showOrdnerInhalt(cutName(txtOrdner.Text, "\"))
                Case ClassOrdnerEintrag.eintragTyp.datei
                    actDateiName = eintrag.dateiname
                    txtDatei.Text = actDateiName
                    ' A double-clicked file runs the same checks as OK.
                    DateiAuswählen()
            End Select
            '
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub comboEndungen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboEndungen.SelectionChanged
        Try
            ' A new filter is applied at once to the folder now shown.
            actWildcard = nzStr(comboEndungen.SelectedValue)
            showOrdnerInhalt(txtOrdner.Text)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub actListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles actListBox.SelectionChanged
        Try
            ' The index is -1 while showOrdnerInhalt clears the list.
            If actListBox.SelectedIndex = -1 Then Exit Sub
            Dim eintrag As ClassOrdnerEintrag = actListBox.SelectedItem
            ' Folder and ".." entries leave the name box unchanged.
            If eintrag.actTyp = ClassOrdnerEintrag.eintragTyp.datei Then
                actDateiName = eintrag.dateiname
                txtDatei.Text = actDateiName
            End If
            '
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub txtOrdner_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtOrdner.KeyUp
        Try
            '
            If e.Key = Key.Enter Then
                ' A typed folder that does not exist leaves the list as it was.
                showOrdnerInhalt(txtOrdner.Text)
            End If
            '
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub txtDatei_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtDatei.KeyUp
        Try
            If e.Key = Key.Enter Then
                DateiAuswählen()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            DateiAuswählen()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Function isAbsPfad(datei As String) As Boolean
        Dim ret As Boolean = False

        Try
            ' Absolute means a UNC prefix or a colon as second character, e.g. "\\srv\a.txt" or
            ' "C:\a.txt"; relative names get joined to the current folder.
            ret = Strings.Left(datei, 2) = "\\" Or Mid(datei, 2, 1) = ":"
        Catch ex As Exception
            showError(ex)
        End Try
        '
        Return ret

    End Function
    Private Function isWildcard(datei As String) As Boolean
        Dim ret As Boolean = False

        Try
            ret = datei.Contains("*") Or datei.Contains("?")
        Catch ex As Exception
            showError(ex)
        End Try
        '
        Return ret
    End Function
    Private Sub DateiAuswählen()
        Try
            Dim dateiName As String
            Dim datei As String
            ' In folder mode the current folder text is returned as is.
            If actFolderSelection Then
                datei = txtOrdner.Text
            Else
                dateiName = txtDatei.Text
                ' An empty name does nothing and keeps the dialog open.
                If dateiName = "" Then Exit Sub
                If isAbsPfad(dateiName) Then
                    datei = dateiName
                Else
                    datei = txtOrdner.Text & "\" & dateiName
                End If
                dateiName = getName(datei)
                ' A typed pattern such as "sub\*.log" becomes the wildcard and the folder part
                ' "sub" is listed instead of closing.
                If isWildcard(dateiName) Then
                    actWildcard = dateiName
                    ' Puts the last real file name back so the pattern does not stay in the box.
                    txtDatei.Text = actDateiName
                    showOrdnerInhalt(cutName(datei))
                    Exit Sub
                End If
                '
                If actApplikationUI.actApplikation.existOrdnerServer(datei) Then
                    txtDatei.Text = actDateiName
                    showOrdnerInhalt(datei)
                    Exit Sub
                End If
                '
                If actFlagSave Then
                    ' An extension is added only when none was typed; "*.txt" yields "txt" so
                    ' "bericht" becomes "bericht.txt", while "*.*" yields "*" and the default
                    ' extension is used.
                    If getExtension(datei) = "" Then
                        Dim wildcard As String = getExtension(actWildcard)
                        If wildcard <> "" AndAlso InStr(wildcard, "*") = 0 AndAlso InStr(wildcard, "?") = 0 Then
                            datei &= "." & wildcard
                        Else
                            If actDefaultEndung <> "" Then datei &= "." & actDefaultEndung
                        End If
                    End If
                    If actApplikationUI.actApplikation.existDateiServer(datei) Then
                        ' Overwriting needs confirmation; answering No keeps the dialog open.
                        If aBMsgBoxX("Wollen Sie die Datei überschreiben?", MessageBoxButton.YesNo, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit Sub
                    End If
                Else
                    ' When opening, the file must already exist.
                    If Not actApplikationUI.actApplikation.existDateiServer(datei) Then
                        aBMsgBox("Die Datei '{Info1}' existiert nicht!", datei)
                        Exit Sub
                    End If
                End If
                '
                actFilterIndex = comboEndungen.SelectedIndex + 1
            End If
            actErgDatei = datei
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub showOrdnerInhalt(ordner As String)
        Try
            ' An empty or missing folder leaves both the list and txtOrdner unchanged.
            If ordner = "" Then Exit Sub
            If Not actApplikationUI.actApplikation.existOrdnerServer(ordner) Then Exit Sub
            Dim style As ClassTextStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText)
            Dim list As Collection
            ' Subfolders are added before files, so folders appear above files.
            list = actApplikationUI.actApplikation.getSubdirListServerX(ordner & "\*.*")
            ' Aborting here happens before the list is cleared, so the old listing stays.
            If list Is Nothing Then Exit Sub
            actListBox.Items.Clear()
            ' The ".." entry is added only when the path contains a backslash, e.g. "C:\Daten"
            ' gets it but "C:" does not.
            If InStr(ordner, "\") Then
                Dim eintrag As New ClassOrdnerEintrag(ClassOrdnerEintrag.eintragTyp.zurück, "..", style, "folder_out.ico")
                actListBox.Items.Add(eintrag)
            End If
            For Each datei As String In list
                Dim eintrag As New ClassOrdnerEintrag(ClassOrdnerEintrag.eintragTyp.ordner, datei, style, "folder.ico")
                actListBox.Items.Add(eintrag)
            Next
            If Not actFolderSelection Then
                list = actApplikationUI.actApplikation.getDateiListServer(ordner & "\" & actWildcard)
                If list Is Nothing Then Exit Sub
                For Each datei As String In list
                    Dim anzeigen As Integer = 1
                    ' The icon is chosen from the file's extension.
                    Dim bildname As String = getBildindexVonDateiEndung(getExtension(datei))
                    If anzeigen Then
                        Dim eintrag As New ClassOrdnerEintrag(ClassOrdnerEintrag.eintragTyp.datei, datei, style, bildname)
                        actListBox.Items.Add(eintrag)
                    End If
                Next
            End If
            If actListBox.Items.Count > 0 Then actListBox.ScrollIntoView(actListBox.Items(0))
            ' The folder text is written last, after the listing is built.
            txtOrdner.Text = ordner
            '
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class

#Region "Klasse zur Filteranzeige der Endungswildcards"
#End Region
