' Builds one collapsible section of a form, with a titled header over a vertically scrolling
' StackPanel that addFormularFeld fills with fields. The constructor passes the section's image
' index, the title style and ModulFormular.getAbschnitt to the base expander, keyed by the
' property's actGebundenAn. Every expand or collapse writes IsExpanded back through
' ModulFormular.setAbschnitt under that same key. Before any change, previewChangeExpanded lets
' the owning form veto it, and a collapse also needs the current text element to save. Focus
' handlers publish the section as the form's actAbschnitt and tint it when actSelectable is set.
Imports elteTra
Imports dalteVio
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class ClassAbschnittExpander
    Inherits ClassExpander

    Public actFormular As ClassFormular
    Public actBezeichnung As String
    ''' <summary>
    ''' Its actGebundenAn is the key for reading the stored section state in the constructor and for
    ''' writing it back in saveOpenClose.
    ''' </summary>
    Public actAbschnittEigenschaft As ClassObjektEigenschaft
    ''' <summary>
    ''' Wraps actPanel so that a long section scrolls inside the expander instead of growing it;
    ''' actPanel is the container addFormularFeld fills.
    ''' </summary>
    Private actScrollViewer As New ScrollViewer
    Public actPanel As New StackPanel
    ''' <summary>
    ''' When True, the preview handler refuses every expand or collapse and takes focus instead, and
    ''' the focus handlers tint the background.
    ''' </summary>
    Public actSelectable As Boolean = False

    Public Sub New(ByVal frm As ClassFormular, ByVal eigenschaft As ClassObjektEigenschaft, ByVal bezeichnung As String, ByVal dx As Double)
        MyBase.New(frm.actApplikationUI.actStyleset, bezeichnung, ModulFormular.getAbschnittBildIndex(eigenschaft), frm.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleAbschnittTitel), ModulFormular.getAbschnitt(frm.actApplikationUI.actApplikation, frm.actDefinition, eigenschaft.actGebundenAn), Nothing, dx, HorizontalAlignment.Center, Nothing, True, True)
        ' A colour equal to Transparent counts as not set, so whatever the base constructor
        ' applied to the header and label is kept.
        If Not ModulColor.isEqualColor(eigenschaft.actAbschnittHintergrundFarbe, System.Windows.Media.Colors.Transparent) Then
            actKopfPanel.Background = New System.Windows.Media.SolidColorBrush(eigenschaft.actAbschnittHintergrundFarbe)
        End If

        If Not ModulColor.isEqualColor(eigenschaft.actAbschnittTextFarbe, System.Windows.Media.Colors.Transparent) Then
            actTextLabel.Foreground = New System.Windows.Media.SolidColorBrush(eigenschaft.actAbschnittTextFarbe)
        End If

        Me.BorderThickness = New Thickness(0, 1, 1, 0)
        Me.BorderBrush = Brushes.White
        actBezeichnung = bezeichnung
        actFormular = frm
        actAbschnittEigenschaft = eigenschaft


        actScrollViewer.Content = actPanel
        actScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        ' Keeps the scroll viewer from taking keyboard focus itself, which would otherwise fire
        ' this section's focus handlers without a field being current.
        actScrollViewer.Focusable = False
        Me.content = actScrollViewer

    End Sub

    ''' <summary>
    ''' Expanded and Collapsed both funnel into saveOpenClose, so the stored state follows every
    ''' change in either direction.
    ''' </summary>
    Private Sub actExpander_Expanded() Handles Me.Expanded
        Try
            saveOpenClose()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassAbschnittExpander_Collapsed() Handles Me.Collapsed
        Try
            saveOpenClose()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub saveOpenClose()
        Try
            ModulFormular.setAbschnitt(actFormular.actApplikationUI.actApplikation, actFormular.actDefinition, actAbschnittEigenschaft.actGebundenAn, IsExpanded)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and the result goes back through abbruch. A selectable
    ''' section always cancels. Otherwise a False from raisePreviewAbschnittChangeExpanded cancels,
    ''' and only a collapse also needs saveActTextElement to return True. For example, a collapse
    ''' the form approves but whose save returns False ends with abbruch True. If something throws,
    ''' abbruch keeps the last value assigned.
    ''' </summary>
    Private Sub ClassAbschnittExpander_previewChangeExpanded(ByVal flagExpanding As Boolean, ByRef abbruch As Boolean) Handles Me.previewChangeExpanded
        Try
            If actSelectable Then
                abbruch = True
                Me.Focus()
                Return
            End If
            abbruch = Not actFormular.raisePreviewAbschnittChangeExpanded(flagExpanding)
            If abbruch Then Return

            If Not flagExpanding Then abbruch = Not actFormular.saveActTextElement()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassTabellenZelle_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Try
            ' LostFocus resets this to Nothing, so actAbschnitt names this section only while it
            ' holds focus.
            actFormular.actAbschnitt = Me

            If actSelectable Then
                ' The highlight appears only when the form has no current field. Its colour is the
                ' styleSelectedAktiv background passed through ModulColor.lightColor with 0.5.
                If actFormular.actFormularFeld Is Nothing Then
                    Dim fraben As System.Windows.Media.Color = actFormular.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSelectedAktiv).actHintergrund
                    Me.Background = New System.Windows.Media.SolidColorBrush(ModulColor.lightColor(fraben, 0.5))
                Else
                    Me.Background = Nothing
                End If
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub ClassTabellenZelle_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try
            actFormular.actAbschnitt = Nothing
            If actSelectable Then Me.Background = Nothing
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The default index -1 appends the field, and any other value goes to Children.Insert. An
    ''' out-of-range index throws there, the error is shown, and raiseAfterInsertFormularFeld is
    ''' skipped.
    ''' </summary>
    Sub addFormularFeld(ByVal formularFeld As ClassFormularFeld, Optional ByVal index As Integer = -1)
        Try
            ' Gives the field right and bottom lines, complementing the section's own top and
            ' right border.
            formularFeld.actTextelement.BorderThickness = New Thickness(0, 0, 1, 1)
            If index = -1 Then
                actPanel.Children.Add(formularFeld)
            Else
                actPanel.Children.Insert(index, formularFeld)
            End If

            actFormular.raiseAfterInsertFormularFeld(formularFeld)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub


End Class
