' Shows a database table inside a collapsible sub-page. The table is handed to the base
' constructor as content and is shown immediately, not built when the sub-page is opened. `free`
' releases the base part, frees the table, and clears the expander.
Imports System.Windows
Imports elteTra
Public Class ClassUnterseiteListe
    Inherits ClassUnterseiteBasis

    Public WithEvents actListe As ClassTabelleDb

    Public Sub New(formularSeite As ClassFormularSeite, liste As ClassTabelleDb, bezeichnung As String)

        ' The table is the content, the label is left-aligned, and the info text is empty.
        MyBase.New(formularSeite, typUnterseite.liste, liste.actDef, HorizontalAlignment.Left, bezeichnung, "", liste)

        actListe = liste
        'der Inhalt wird sofort aufgebaut
    End Sub
    '####################################################################################
    Public Sub free()
        Try

            freeBasis()

            ' The Nothing check lets repeated calls to `free` skip the table once it has been
            ' released.
            If actListe IsNot Nothing Then
                actListe.free()
                actListe = Nothing
            End If

            actExpander.content = Nothing
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
    '***********************************************************************************************************************************
End Class
