' Builds one tab page of a relation query. Its header shows the related property's name and the
' related object's image. Its content is built on first display and pairs a combo box, which
' chooses how related records must match, with an embedded query form for the related object
' definition. The owning ClassAbfrageRelationen supplies the application UI, the parent selection
' and the flags. It calls create when the tab is selected and savex before another tab takes over.
' The chosen match kind is held in actSelektionsArt and reaches the condition only in savex, which
' either links the sub-form's selection into the parent selection or removes that condition.
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.Windows


Imports dalteVio.ClassBedingung
Imports elteTra
Imports dalteVio


Public Class ClassAbfrageRelation
    Inherits ClassTabItem

    ''' <summary>
    ''' Owning tab control; it supplies the parent selection that savex edits and tracks which tab
    ''' is currently shown.
    ''' </summary>
    Public actAbfrageRelationen As ClassAbfrageRelationen

    Public actEigenschaft As ClassObjektEigenschaft
    ''' <summary>
    ''' Condition in the parent selection for this property, or Nothing while no subselection is
    ''' stored; savex creates or clears it.
    ''' </summary>
    Public actBedingung As ClassBedingung

    ''' <summary>
    ''' Embedded query form, created lazily by create; while it is Nothing the page has no content
    ''' yet.
    ''' </summary>
    Public WithEvents actUnterabfrage As ClassAbfrageFormular
    Public WithEvents actInfoLabel As ClassLabelImage

    ''' <summary>
    ''' Match kind chosen in the combo box; it is kept apart from actBedingung until savex copies it
    ''' over.
    ''' </summary>
    Public actSelektionsArt As ClassBedingung.selektionBeziehung
    Public WithEvents actSelektionsArtComboBox As New ComboBox

    Public Sub New(abfrageRelationen As ClassAbfrageRelationen, eigenschaft As ClassObjektEigenschaft, bedingung As ClassBedingung)

        Dim style As ClassTextStyle

        style = abfrageRelationen.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleRegister)
        ' The header image comes from the related object definition; the header text is filled
        ' later by updateInfo.
        actInfoLabel = New ClassLabelImage("", System.Windows.HorizontalAlignment.Left, style, eigenschaft.getUnterObjektDefinition(Nothing).actBildIndex, Nothing, False, True)
        Me.setKopfImage(actInfoLabel, actInfoLabel.actImage)

        Me.actAbfrageRelationen = abfrageRelationen
        Me.actEigenschaft = eigenschaft
        Me.actBedingung = bedingung
        ' Without an existing condition the page starts at keineSelektion, otherwise it resumes
        ' the stored relation kind.
        If bedingung Is Nothing Then
            Me.actSelektionsArt = selektionBeziehung.keineSelektion ' Ausgehend von Formulareinstellungen Formulartyp
        Else
            Me.actSelektionsArt = Me.actBedingung.actUnterSelektionBeziehung
        End If
        ' Runs last because it reads actEigenschaft and actBedingung and writes into actInfoLabel,
        ' all of which are set above.
        Me.updateInfo()


    End Sub

    Public Sub create()

        Dim dockPanel As DockPanel
        Dim liste As New ClassListeSource(True)

        Try
            ' Abfrageformular erzeugen, falls nötig
            If Me.actUnterabfrage IsNot Nothing Then
                ' Content is built only once, so reselecting the tab keeps the existing form.
                Exit Sub
            End If

            dockPanel = New DockPanel
            Me.Content = dockPanel

            ' The combo box is docked at the top; the sub-form is added later as the last child
            ' and, under the DockPanel default, fills the remaining space.
            DockPanel.SetDock(Me.actSelektionsArtComboBox, Dock.Top) ' Unterselektion

            liste.Add(New ClassListeEintrag("Keine Selektion", ClassBedingung.selektionBeziehung.keineSelektion, False))
            liste.Add(New ClassListeEintrag("Zutreffend", ClassBedingung.selektionBeziehung.zutreffend, False))
            liste.Add(New ClassListeEintrag("Nicht zutreffend", ClassBedingung.selektionBeziehung.nichtZutreffend, False))

            Me.actSelektionsArtComboBox.DisplayMemberPath = "info"
            Me.actSelektionsArtComboBox.SelectedValuePath = "wert"
            Me.actSelektionsArtComboBox.ItemsSource = liste
            ' Set after ItemsSource so the stored kind can be matched against the entries' wert;
            ' the resulting SelectionChanged writes the same value back.
            Me.actSelektionsArtComboBox.SelectedValue = Me.actSelektionsArt
            dockPanel.Children.Add(Me.actSelektionsArtComboBox)

            ' Verknüpfte Objektform erzeugen
            Me.actUnterabfrage = New ClassAbfrageFormular(Me.actAbfrageRelationen.actApplikationUI,
                                                         Nothing,
                                                         Nothing,
                                                         Me.actAbfrageRelationen.actAlleFelder,
                                                         Me.actEigenschaft.getUnterObjektDefinition(Nothing),
                                                         If(Me.actBedingung?.actUnterselektion, New ClassBedingungen(Me.actBedingung)),
                                                         Me.actAbfrageRelationen.actIstErsetzung,
                                                         ModulAbfrageFormular.AbfrageTyp.Relation)
            ' The sub-form above edits the existing subselection if there is one; otherwise it
            ' gets a fresh ClassBedingungen built from actBedingung, which may itself be Nothing.
            Me.actUnterabfrage.Margin = New Thickness(0, 4, 0, 0)

            dockPanel.Children.Add(Me.actUnterabfrage)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub updateInfo()

        Dim text As String
        Dim weight As FontWeight

        Try
            text = Me.actEigenschaft.actBezeichnung
            ' Bold with a trailing " ..." only when a stored subselection is active; for example,
            ' a property labelled "Kunde" with an active subselection shows "Kunde ..." in bold.
            If Me.actBedingung IsNot Nothing AndAlso Me.actBedingung.actUnterselektion IsNot Nothing AndAlso Me.actBedingung.actUnterselektion.istAktiv Then
                text &= " ..."
                weight = FontWeights.Bold
            Else
                weight = FontWeights.Regular
            End If
            Me.actInfoLabel.setText(text)
            Me.actInfoLabel.actTextLabel.FontWeight = weight

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try


    End Sub

    Public Function savex() As Boolean

        Dim unterSelektionen As ClassBedingungen

        Try
            ' If the sub-form cannot save, Exit Function returns False and the parent selection is
            ' left untouched.
            If Me.actUnterabfrage.save = False Then Exit Function

            'Selektion aktualisieren
            unterSelektionen = Me.actAbfrageRelationen.actSelektion

            ' A condition is kept only when a match kind is chosen and the sub-form's selection is
            ' active; keineSelektion removes the condition even if the sub-form still holds
            ' criteria.
            If Me.actSelektionsArt <> selektionBeziehung.keineSelektion AndAlso Me.actUnterabfrage.actSelektion.istAktiv Then
                ' Bedingung neu setzen
                If Me.actBedingung Is Nothing Then
                    ' Created only on the first qualifying save; later saves reuse it and only
                    ' update its kind and subselection.
                    Me.actBedingung = New ClassBedingung(Me.actEigenschaft.actGebundenAn)
                    unterSelektionen.addBedingung(Me.actBedingung, 0)
                End If
                Me.actBedingung.actUnterSelektionBeziehung = Me.actSelektionsArt
                Me.actBedingung.actUnterselektion = Me.actUnterabfrage.actSelektion
                ' Links both ways: the condition points to the subselection, and the subselection
                ' points back to its parent condition.
                Me.actUnterabfrage.actSelektion.actVaterBedingung = Me.actBedingung

            ElseIf Me.actBedingung IsNot Nothing Then
                ' Bedingung entfernen
                If Me.actBedingung.actUnterselektion IsNot Nothing Then Me.actBedingung.actUnterselektion.actVaterBedingung = Nothing
                ' Removal is keyed by actGebundenAn, the same key ClassAbfrageRelationen uses to
                ' find this condition.
                unterSelektionen.removeBedingung(Me.actEigenschaft.actGebundenAn)
                Me.actBedingung = Nothing

            End If
            ' Refreshes the header so its bold state matches the condition just set or removed.
            Me.updateInfo()

            Return True

        Catch ex As Exception
            ' After an exception the function returns its default, False.
            ModulMeldung.showError(ex, 0, "")

        End Try


    End Function

    Private Sub actSelektionsArtComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles actSelektionsArtComboBox.SelectionChanged
        Try
            ' Only the field changes here; the condition is updated on the next savex.
            Me.actSelektionsArt = CType(DirectCast(Me.actSelektionsArtComboBox.SelectedItem, ClassListeEintrag).wert, Integer)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actUnterabfrage_artChanged() Handles actUnterabfrage.artChanged
        Try
            ' Editing the sub-form switches an unset kind to zutreffend, while an explicit choice
            ' such as nichtZutreffend is kept; setting SelectedValue fires SelectionChanged, which
            ' updates actSelektionsArt.
            If Me.actSelektionsArt <> selektionBeziehung.keineSelektion Then Exit Sub
            Me.actSelektionsArtComboBox.SelectedValue = selektionBeziehung.zutreffend
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actInfoLabel_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles actInfoLabel.PreviewMouseDown
        Try

            ' Clicking a header first saves the tab currently shown; nothing is saved when no tab
            ' has been shown yet or when this tab's own header is clicked.
            If Me.actAbfrageRelationen.actAbfrageRelation Is Nothing Or Me.actAbfrageRelationen.actAbfrageRelation Is Me Then Exit Sub

            ' A failed save marks the click as handled, which stops the tab switch and leaves the
            ' current page shown.
            e.Handled = Not Me.actAbfrageRelationen.actAbfrageRelation.savex

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

End Class
