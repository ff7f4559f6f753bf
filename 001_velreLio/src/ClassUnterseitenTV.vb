' Ties the form page's sub-pages to the tree items of a ClassFormularListe. A form sub-page shows
' the record of one ClassDatensatzTV; selecting it selects that tree item, and collapsing the item
' removes the bottom-most list sub-page and sets actInsertRelOnCreate on the list. A list sub-page
' shows the rows of a ClassRelationTV. Choosing a row either expands the relation or selects the
' row's own tree item, and rows defined as documents also get a preview.
Imports elteTra
Imports dalteVio

Public Class ClassUnterseiteFormularTV
    Inherits ClassUnterseiteFormular

    Public actFormularListe As ClassFormularListe

    Public Sub New(ByVal formularListe As ClassFormularListe, ByVal datensatzTV As ClassDatensatzTV, Optional ByVal hideLeereFelder As Boolean = False)
        ' The base form receives its page from the list, and its record and relation info from the
        ' tree item.
        MyBase.New(formularListe.actFormularSeite, datensatzTV.actRecord, datensatzTV.getRelationInfo, hideLeereFelder)

        Try
            actFormularListe = formularListe
            actDatensatzTV = datensatzTV
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassUnterseiteFormularTV_Selected() Handles Me.Selected

        Try
            ' An incomplete tree item is left unselected.
            If actDatensatzTV.actIsUnvollständig Then Exit Sub

            actDatensatzTV.selectItem(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Declared WithEvents so the item's Collapsed event reaches the handler below. It is set in
    ''' the constructor and cleared in free.
    ''' </summary>
    Public WithEvents actDatensatzTV As ClassDatensatzTV
    Private Sub actDatensatzTV_Collapsed() Handles actDatensatzTV.Collapsed

        Try
            Dim liste As ClassUnterseiteListe = actFormularSeite.findUnterseiteListeTV
            If liste IsNot Nothing Then
                actFormularSeite.remove(liste)
            End If

            actFormularListe.actInsertRelOnCreate = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Overrides Sub free()

        Try
            ' Base cleanup runs first. Setting the WithEvents field to Nothing then detaches the
            ' Collapsed handler.
            MyBase.free()

            actDatensatzTV = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

End Class


Public Class ClassUnterseiteListeTV
    Inherits ClassUnterseiteListe

    Public actFormularListe As ClassFormularListe
    Public actRelationTV As ClassRelationTV

    Public Sub New(ByVal formularListe As ClassFormularListe, ByVal liste As ClassTabelleDb, ByVal relationTV As ClassRelationTV, ByVal bezeichnung As String)
        MyBase.New(formularListe.actFormularSeite, liste, bezeichnung)

        actFormularListe = formularListe
        actRelationTV = relationTV
    End Sub

    Private Sub actListe_newSelectedRow() Handles actListe.newSelectedRow

        Try
            ' Relations of the leer kind ignore row changes entirely.
            If actRelationTV.actTyp = ClassEintragTV.typFormularDaten.leer Then Exit Sub

            Dim satz As ClassObjektRecord = actListe.getActZeile
            If satz Is Nothing Then Exit Sub

            ' When the relation is collapsed or incomplete, the row is stored in actSelRecord
            ' before the relation is expanded. Otherwise the row's existing tree item is looked
            ' up, given the row as its record and selected.
            If actRelationTV.IsExpanded = False OrElse actRelationTV.actIsUnvollständig Then
                actRelationTV.actSelRecord = satz
                actRelationTV.IsExpanded = True
            Else
                Dim datensatzTV As ClassDatensatzTV = actRelationTV.getDatensatz(satz, True)
                If datensatzTV Is Nothing Then Exit Sub

                datensatzTV.actRecord = satz
                datensatzTV.selectItem(True)
            End If

            ' The preview is shown for document rows whichever branch ran above.
            If satz.actDefinition.isDokument Then
                actFormularListe.showDokumentVorschau(satz)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    Private Sub actListe_openTabellenZeile(tabellenZeile As ClassTabellenZeile) Handles actListe.openTabellenZeile

        Try
            actFormularListe.showTabellenZeile(tabellenZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actListe_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles actListe.LostFocus

        Try
            ' Losing focus clears the row selection by passing Nothing.
            actListe.doSelectZeile(Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

End Class
