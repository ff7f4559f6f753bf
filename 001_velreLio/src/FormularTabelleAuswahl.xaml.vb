' Lets the user pick the source table for a data import from the tables and views of a database,
' plus a header-row option. The constructor restores the window size, enables the header option
' only for Excel sources and fills the combo box from the database schema. OK or Enter copies the
' selection into the public fields and closes. Cancel or Escape closes without changing them, so
' actTabelle keeps its initial value.
Imports System
Imports System.Windows
Imports System.Windows.Input
Imports elteTra
Imports dalteVio

Public Class FormularTabelleAuswahl
    Private actHilfedatei As String
    ''' <summary>
    ''' The result fields are written only by selectTabelle; the caller reads them after the window
    ''' has closed.
    ''' </summary>
    Public actTabelle As String = ""
    Public actÜberschriftInErsterZeile As Boolean

    Public Sub New(db As ClassDatenbank, excelDb As Boolean, überschriftInErsterZeile As Boolean, importTabelle As String, hilfeDatei As String)
        Try
            InitializeComponent()
            Call checkWindowSize(Me, "DataImport_Table", True, False, 0)
            actHilfedatei = hilfeDatei
            ' The header option stays visible for other sources, but it cannot be changed and
            ' keeps the value passed in.
            optionHeader.IsEnabled = excelDb
            optionHeader.IsChecked = überschriftInErsterZeile
            Call initCombobox(db, importTabelle)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub FormularTabelleAuswahl_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            Call checkWindowSize(Me, "DataImport_Table", False, False, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click
        Try
            openHelp(actHilfedatei, "aBDataImport_SourceTable")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Call selectTabelle()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub selectTabelle()
        Try
            actTabelle = nzStr(comboBoxTables.SelectedValue)
            actÜberschriftInErsterZeile = optionHeader.IsChecked.Value
            Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub initCombobox(db As ClassDatenbank, importTabelle As String)
        Dim tabellen As ClassDbRecordList
        ' All entries of the restriction array stay Nothing, so they filter nothing; only its
        ' length differs: three elements for SQL databases and four otherwise.
        Dim restrictions() As String = Nothing
        Dim tabelle As String

        Try
            Dim tabellenListe As New ClassListeSource(True)
            If db.isSql() Then
                ReDim restrictions(2)
            Else
                ReDim restrictions(3)
            End If
            ' The final argument limits the rows to TABLE_TYPE TABLE or VIEW.
            tabellen = db.getSchemaTable("TABLES", restrictions, "TABLE_NAME", "TABLE_TYPE IN ('TABLE','VIEW')")
            For Each tabellenRec As ClassDbRecord In tabellen
                tabelle = nzStr(tabellenRec.getValue("TABLE_NAME", True))
                ' The table name serves as both the stored value and the shown text of the entry.
                Call tabellenListe.addEintrag(New ClassListeEintrag(tabelle, tabelle, False), False)
            Next
            comboBoxTables.SelectedValuePath = "wert"
            comboBoxTables.DisplayMemberPath = "info"
            comboBoxTables.ItemsSource = tabellenListe
            ' If importTabelle is not among the listed names, the combo box starts with no
            ' selection.
            comboBoxTables.SelectedValue = importTabelle
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularTabelleAuswahl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' PreviewKeyDown tunnels, so Enter and Escape reach this handler before the focused
            ' control; setting Handled stops the combo box from processing them too.
            Select Case e.Key
                Case Key.Enter
                    e.Handled = True
                    Call selectTabelle()
                Case Key.Escape
                    e.Handled = True
                    Close()
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
