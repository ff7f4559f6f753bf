Imports elteTra

''' <summary>
''' A column for record tables: the constructor binds it to its table as a ClassTabelleRecords, and
''' double-clicking the column's label asks that table to sort by this column. Exceptions in either
''' step go to showError rather than propagating.
''' </summary>
Public Class ClassTabellenColumnRecords
    Inherits ClassTabellenColumn

    '
    ' -----------------------------------------------------------------------
    ' constructor
    ' -----------------------------------------------------------------------
    Public Sub New(tabelle As ClassTabelle, formatierung As ClassTextelementFormatierung, dx As Double, autoSizeOnStart As Boolean)
        MyBase.New(tabelle, formatierung, dx, autoSizeOnStart, False, "")
        Try

            ' A table that is not a ClassTabelleRecords makes this cast throw. The error is shown,
            ' and the column still exists.
            actTabelle = CType(tabelle, ClassTabelleRecords)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    '
    ' ------------------------------------------------------
    '
    ' ------------------------------------------------------
    Private Sub actLabel_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles actLabel.MouseDoubleClick
        Try

            ' When actTabelle is not a ClassTabelleRecords, this cast throws, so the double click
            ' only reports the error and does no sorting.
            CType(actTabelle, ClassTabelleRecords).setSortierung(Me)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
