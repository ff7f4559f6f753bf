' Shows one tab per relation property of an object definition, with the tabs docked on the right.
' Each tab edits the subselection stored for its property inside a parent selection. The
' constructor decides which tabs exist, and a tab's content is built lazily when it is first
' selected. actAbfrageRelation tracks the tab last shown so that it can be saved, either by
' saveActUnterAbfrage or by a header click in ClassAbfrageRelation.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls

Imports elteTra
Imports dalteVio


Public Class ClassAbfrageRelationen
    Inherits TabControl

    Public actApplikationUI As ClassApplikationUI
    Public actIstErsetzung As Boolean
    Public actAlleFelder As Boolean

    Public actDef As ClassObjektDefinition
    Public actSelektion As ClassBedingungen
    ''' <summary>
    ''' Tab last shown; Nothing until the first selection.
    ''' </summary>
    Public actAbfrageRelation As ClassAbfrageRelation = Nothing

    'Verknüpfte Objekte abhandeln
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal istErsetzung As Boolean, ByVal alleFelder As Boolean, ByVal IDObjekt As String, ByVal selektion As ClassBedingungen)
        Dim links As Collection
        Dim eigenschaft As ClassObjektEigenschaft
        Dim bedingung As ClassBedingung
        Dim detailSelektionKonfiguriert As Boolean
        Dim unterSelektion As ClassBedingungen
        Dim abfrageRelation As ClassAbfrageRelation

        Try
            Me.actApplikationUI = applikationUI
            Me.actIstErsetzung = istErsetzung
            Me.actAlleFelder = alleFelder

            Me.actDef = applikationUI.actApplikation.getObjektDefinition(IDObjekt, True)
            Me.actSelektion = selektion

            ' Alle Unterelemente durchgehen und Tabs anlegen
            Me.TabStripPlacement = Dock.Right
            links = Me.actDef.getRelationenEigenschaften
            ' An object definition without relation properties leaves the control with no tabs.
            If links Is Nothing Then Exit Sub

            For Each eigenschaft In links

                ' UnterObjekt bestimmen
                eigenschaft.getUnterObjektDefinition(Nothing)

                ' Objektform erzeugen
                If Me.actSelektion Is Nothing Then
                    bedingung = Nothing
                Else
                    ' Existing condition for this property, matched by actGebundenAn; Nothing when
                    ' the selection has none.
                    bedingung = Me.actSelektion.findBedingung(eigenschaft.actGebundenAn)
                End If
                If bedingung Is Nothing Then
                    unterSelektion = Nothing
                Else
                    unterSelektion = bedingung.actUnterselektion
                End If

                ' With actAlleFelder every relation property gets a tab; otherwise only properties
                ' whose condition already holds a subselection do, so a selection with a
                ' subselection on one of three relations yields one tab.
                If Me.actAlleFelder Then
                    detailSelektionKonfiguriert = True
                Else
                    detailSelektionKonfiguriert = unterSelektion IsNot Nothing
                End If

                If detailSelektionKonfiguriert Then
                    abfrageRelation = New ClassAbfrageRelation(Me, eigenschaft, bedingung)
                    Me.Items.Add(abfrageRelation)
                End If


            Next

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Sub

    ' Inhalt Objektform anzeigen
    Private Sub actRegister_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles Me.SelectionChanged
        Dim abfrageRelation As ClassAbfrageRelation

        Try
            abfrageRelation = DirectCast(Me.SelectedItem, ClassAbfrageRelation)
            ' SelectionChanged also bubbles up from selectors inside the tab content, such as the
            ' combo box; in that case the selected tab is unchanged and the handler returns here.
            If abfrageRelation Is Me.actAbfrageRelation Then Exit Sub

            ' Builds the page on its first selection; create itself returns early on later ones.
            abfrageRelation.create()

            Me.actAbfrageRelation = abfrageRelation

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try


    End Sub

    Public Function saveActUnterAbfrage() As Boolean

        Try
            ' With no tab shown there is nothing to save, which counts as success.
            If Me.actAbfrageRelation Is Nothing Then Return True
            Return Me.actAbfrageRelation.savex

        Catch ex As Exception
            ' After an exception the function returns its default, False.
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

End Class
