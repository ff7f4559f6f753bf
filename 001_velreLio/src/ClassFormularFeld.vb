' Provides one input field of a form, built on ClassEingabeFeld from its property's name, label
' style, colours, formatting and the initial data for its user datatype. GotFocus makes it the
' form's actFormularFeld and LostFocus clears that again, which the context menu's enableMenu and
' the section highlight then read. When actSelectable is set, the focus highlight moves from the
' text element to the whole field.
Imports dalteVio
Imports elteTra

Public Class ClassFormularFeld
    Inherits ClassEingabeFeld

    Dim actFormular As ClassFormular
    Public actEigenschaft As ClassObjektEigenschaft
    Public actSelectable As Boolean = False
    Public Sub New(ByVal formular As ClassFormular, ByVal eigenschaft As ClassObjektEigenschaft, ByVal formatierung As ClassTextelementFormatierung, Optional ByVal zeile As ClassObjektRecord = Nothing)
        MyBase.New(formular.actApplikationUI, eigenschaft.getFullName, formular.actApplikationUI.getTextStyleBezeichnung(eigenschaft.actBezeichnungHervorgehoben), eigenschaft.actBezeichnungHintergrundFarbe, eigenschaft.actBezeichnungTextFarbe, formatierung, ModulDatentypen.initData(eigenschaft.actDatentypUser), eigenschaft.actBezeichnungAusblenden, 0, zeile, eigenschaft.actInfo)
        Try
            actFormular = formular
            actEigenschaft = eigenschaft
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassFormularFeld_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Try
            actFormular.actFormularFeld = Me

            ' The text element's own background is cleared so that the field's styleSelectedAktiv
            ' brush shows through. LostFocus restores it through setTextelementBackground.
            If actSelectable Then
                Me.Background = actFormular.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv).actBackgroundBrush
                actTextelement.Background = Nothing
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassFormularfeld_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try
            ' This clears the form's current field unconditionally, not only when it still points
            ' to this field.
            actFormular.actFormularFeld = Nothing

            If actSelectable Then
                Me.Background = Nothing
                actTextelement.setTextelementBackground()
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub


End Class
