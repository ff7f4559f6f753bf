' Represents one table cell as a text element that knows its parent row and column index, and
' keeps the owning table's current cell and record in step with keyboard focus. When a cell in a
' data row gains focus, it becomes the table's current cell and record, its row is selected, and a
' change notification is raised. On focus loss these are cleared and the notification is raised
' again. Moving focus to another cell of the same row skips the record handling that otherwise
' runs when focus leaves.
Imports dalteVio

Imports elteTra
Imports System.Windows.Input

Imports System.Windows
Imports System.Windows.Media

Public Class ClassTabellenZelle
    Inherits ClassTextelement

    'Gibt die übergeordnete Tabellen-Zeile aus
    Public actTabellenZeile As ClassTabellenZeileBasis

    ''' <summary>
    ''' Spaltenindex auf Row-Element
    ''' </summary>
    ''' <remarks></remarks>
    Public actSpaltenNr As Integer

    ''' <summary>
    ''' Hintergrund-Brush, wenn von der Einstellung des classTabellenZeile abgewichen werden soll
    ''' </summary>
    ''' <remarks></remarks>
    Public actAbweichenderHintergrund As Brush


    Sub New(ByVal tabellenZeile As ClassTabellenZeileBasis, ByVal spaltenNr As Integer, ByVal formatierung As ClassTextelementFormatierung, ByVal zeile As ClassObjektRecord, Optional ByVal datenUser As Object = Nothing, Optional ByVal suchFeld As String = "")


        MyBase.New(formatierung, zeile, datenUser, False, suchFeld)

        ' Column index 0 is rejected with a message, and the constructor returns before the parent
        ' row and index are stored.
        If spaltenNr = 0 Then
            aBMsgBox("Spalten-Index angeben", "", "", "", False, MessageBoxImage.None, False)
            Exit Sub
        End If

        actTabellenZeile = tabellenZeile
        actSpaltenNr = spaltenNr

    End Sub

    ''' <summary>
    ''' Setzen des Background unabhängig von der Zeile
    ''' </summary>
    ''' <param name="hintergrund"></param>
    ''' <param name="textStyle"></param>
    ''' <remarks></remarks>
    Public Sub setBackground(ByVal hintergrund As Brush, ByVal textStyle As ClassTextStyle)

        Try
            actAbweichenderHintergrund = hintergrund

            ' Passing Nothing drops the override and falls back to the given style's background,
            ' so the same method both sets and clears a cell-specific background.
            If actAbweichenderHintergrund Is Nothing Then
                Me.Background = textStyle.actBackgroundBrush
            Else
                Me.Background = actAbweichenderHintergrund
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassTabellenZelle_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.PreviewLostKeyboardFocus
        Try
            Dim neueZelle As ClassTabellenZelle = getZelle(e.NewFocus)

            If Not neueZelle Is Nothing Then 'Zelle ist neu fokussiert
                ' Moving between cells of one row keeps the same record, so the lost-focus
                ' handling for the record runs only when focus leaves the row.
                If neueZelle.actTabellenZeile Is Me.actTabellenZeile Then Exit Sub  'Zelle innerhalb derselben Tabellen-Zeile weiß nicht auf Daten zugreifen
            End If

            Call handlePreviewLostKeyboardFocus(e, Me.actRecord)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassTabellenZelle_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Try

            ' Only real data rows update the table's selection, and this check is what lets the
            ' later cast to ClassTabellenZeile succeed.
            If Not Me.actTabellenZeile.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then Exit Sub

            With Me.actTabellenZeile.actTabelle
                .actZelle = Me
                .actRecord = Me.actRecord

                actTabellenZeile.actTabelle.doSelectZeile(CType(actTabellenZeile, ClassTabellenZeile))

                .raiseNewSelectedZelle()
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassTabellenZelle_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try

            With Me.actTabellenZeile.actTabelle

                .actZelle = Nothing
                .actRecord = Nothing

                .raiseNewSelectedZelle()
            End With

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function getColumn() As ClassTabellenColumn
        Dim ergebnis As ClassTabellenColumn = Nothing

        Try
            ' The column is looked up by this cell's index and cast to ClassTabellenColumnDb; if
            ' the lookup or the cast fails, the error is shown and Nothing is returned.
            ergebnis = CType(Me.actTabellenZeile.actTabelle.actColumns.Item(actSpaltenNr), ClassTabellenColumnDb)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function
End Class
