' Column for the Outlook table with one added flag, actIsUserValue. True marks an input column
' whose cells take defaults from the table's actStandardWerte; False marks a column filled from
' the Outlook item.
Imports elteTra

Public Class ClassTabellenColumnOutlook
    Inherits ClassTabellenColumn

    Public actIsUserValue As Boolean

    '
    ' -----------------------------------------------------------------------
    ' constructor
    ' -----------------------------------------------------------------------
    Public Sub New(tabelle As ClassTabelleOutlook,
                   formatierung As ClassTextelementFormatierung,
                   dx As Double, autoSizeOnStart As Boolean,
                   isUserValue As Boolean)
        MyBase.New(tabelle, formatierung, dx, autoSizeOnStart, False, "")
        Try

            actIsUserValue = isUserValue

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
