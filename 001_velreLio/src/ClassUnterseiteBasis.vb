' A WPF DockPanel that shows one sub-page of a form page, either a form or a list, inside an
' expander. The expander's header holds an optional 16x16 image, a caption and an info text, and a
' splitter is docked below the content. Which sub-page is selected is stored in the owning page's
' actUnterseite: the focus handlers ask the page to select or clear this panel, and
' updateSelektion thickens the border when this instance is the selected one. The accessors
' downcast Me according to actTyp, so the type given to the constructor must match the subclass
' actually built. After freeBasis sets actTyp to leer, updateSelektion does nothing and the
' accessors return Nothing.
Option Compare Text
Option Explicit On
Option Strict On


Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports dalteVio
Imports elteTra

Public Class ClassUnterseiteBasis
    Inherits DockPanel

    Public Event Selected()
    ''' <summary>
    ''' Any exception goes to showError, which leaves the panel only partly built.
    ''' </summary>
    Public Sub New(ByVal formularSeite As ClassFormularSeite, _
                   ByVal typ As typUnterseite, _
                   ByVal def As ClassObjektDefinition, _
                   ByVal ausrichtungX As HorizontalAlignment, _
                   ByVal bezeichnung As String, _
                   Optional ByVal info As String = "", _
                   Optional ByVal inhalt As FrameworkElement = Nothing)
        Dim s As ClassStyleSet
        Dim id As String
        Dim kopfPanel As New StackPanel
        Dim bild As ClassImage = Nothing
        Try
            actFormularSeite = formularSeite
            actTyp = typ
            s = formularSeite.actApplikationUI.actStyleset
            Dim st As ClassTextStyle = s.getTextStylex(ClassStyleSet.typTextStyles.styleStandardExpander)
            'Kopfbereich erzeugen
            kopfPanel.Orientation = Orientation.Horizontal
            ' The image is created only when the definition has a non-empty image index, and only
            ' then does the caption get the 8 px left margin.
            If def.actBildIndex <> "" Then
                bild = New ClassImage(def.actBildIndex, 16, 16, True)
                If Not bild Is Nothing Then kopfPanel.Children.Add(bild)
            End If
            actBezeichnungLabel = New ClassLabel(bezeichnung, HorizontalAlignment.Left, st, Nothing)
            If Not bild Is Nothing Then actBezeichnungLabel.Margin = New Thickness(8, 0, 0, 0)
            ' All padding except the existing right padding is removed, so caption and info sit
            ' flush in the header row.
            actBezeichnungLabel.Padding = New Thickness(0, 0, actBezeichnungLabel.Padding.Right, 0)
            kopfPanel.Children.Add(actBezeichnungLabel)
            actInfoLabel = New ClassLabel(info, HorizontalAlignment.Left, st, Nothing)
            actInfoLabel.Padding = New Thickness(0, 0, actInfoLabel.Padding.Right, 0)
            ' The info label shares the expander text style but uses normal weight, which sets it
            ' apart from the caption.
            actInfoLabel.FontWeight = FontWeights.Normal
            kopfPanel.Children.Add(actInfoLabel)
            'Expander erzeugen
            actExpander = New ClassExpander(s, _
                                       "", _
                                       "", _
                                       st, _
                                       False, _
                                       inhalt, _
                                       0, _
                                       ausrichtungX, _
                                       kopfPanel, _
                                       True, _
                                       True)
            ' Focusable is needed so the LayoutUpdated handler can focus the expander, and that
            ' bubbling GotFocus then selects this panel.
            actExpander.Focusable = True
            ' This is the unselected border, with no left edge and 1 px elsewhere. updateSelektion
            ' switches between this and 2/3/3/3.
            actExpander.BorderThickness = New Thickness(0, 1, 1, 1)
            actExpander.BorderBrush = Brushes.Gray
            ' Example: a form in main group 7 gets the id "FormHeight_7" and a list gets
            ' "ListHeight_7", so forms and lists of one group keep separate splitter ids.
            If actTyp = typUnterseite.formular Then
                id = "FormHeight"
            Else
                id = "ListHeight"
            End If
            id &= "_" & def.actIDHauptGruppe
            actSplitter = New ClassSplitter(inhalt, True, 2, 0, False, id, 300)
            ' The splitter stays disabled until the expander's Expanded event enables it.
            actSplitter.IsEnabled = False
            ' The splitter is added before the expander because DockPanel's last child fills the
            ' remaining space, which leaves the splitter as a strip at the bottom.
            DockPanel.SetDock(actSplitter, Dock.Bottom)
            Me.Children.Add(actSplitter)
            Me.Children.Add(actExpander)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Once the page reference is cleared, the focus handlers exit early.
    ''' </summary>
    Public Sub freeBasis()
        Try
            actFormularSeite = Nothing
            actTyp = typUnterseite.leer
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    Public Enum typUnterseite
        leer
        formular
        liste
    End Enum
    Public Sub updateSelektion()
        Try
            ' This check runs before actFormularSeite is touched, because freeBasis has set it to
            ' Nothing.
            If actTyp = typUnterseite.leer Then Exit Sub
            If actFormularSeite.actUnterseite Is Me Then
                actExpander.BorderThickness = New Thickness(2, 3, 3, 3)
            Else
                actExpander.BorderThickness = New Thickness(0, 1, 1, 1)
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    Public Sub setBezeichnung(ByVal text As String)
        Try
            'Bezeichnung setzen
            actBezeichnungLabel.setText(text)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    Public Sub setInfo(ByVal text As String)
        Try
            'Zusatzinfo setzen
            actInfoLabel.setText(text)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Only this instance's border is refreshed here, and Selected is raised only on selection,
    ''' after the border change.
    ''' </summary>
    Public Sub doSelected(ByVal flag As Boolean)
        Try
            If flag Then
                'Selektieren
                actFormularSeite.actUnterseite = Me
                updateSelektion()
                RaiseEvent Selected()
            Else
                'Deselektieren
                actFormularSeite.actUnterseite = Nothing
                updateSelektion()
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' With actTyp leer, or a cast that fails and is reported through showError, the result is
    ''' Nothing.
    ''' </summary>
    Public Function getActZeile() As ClassObjektRecord
        Dim z As ClassObjektRecord = Nothing
        Try
            Select Case actTyp
                Case typUnterseite.formular
                    z = DirectCast(Me, ClassUnterseiteFormular).actZeile
                Case typUnterseite.liste
                    z = DirectCast(Me, ClassUnterseiteListe).actListe.getActZeile
            End Select
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return z
    End Function
    ''' <summary>
    ''' Only a list has a table: its actListe is returned directly, and a form gives Nothing.
    ''' </summary>
    Public Function getActTabelle() As ClassTabelleDb
        Dim t As ClassTabelleDb = Nothing
        Try
            Select Case actTyp
                Case typUnterseite.liste
                    t = DirectCast(Me, ClassUnterseiteListe).actListe
            End Select
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return t
    End Function
    ''' <summary>
    ''' Only the form type yields a result, and every other type returns Nothing.
    ''' </summary>
    Public Function getActFormular() As ClassFormular
        Dim f As ClassFormular = Nothing
        Try
            Select Case actTyp
                Case typUnterseite.formular
                    f = DirectCast(Me, ClassUnterseiteFormular).actFormular
            End Select
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
        Return f
    End Function
#Region "***** Deklarationen *****"
    ''' <summary>
    ''' This is the owning page, whose actUnterseite holds the currently selected sub-page.
    ''' </summary>
    Public actFormularSeite As ClassFormularSeite
    Public actTyp As typUnterseite
    Public actBezeichnungLabel As ClassLabel
    Public actInfoLabel As ClassLabel
    Public WithEvents actExpander As ClassExpander
    Public WithEvents actSplitter As ClassSplitter
#End Region
#Region "***** Handler *****"
    ''' <summary>
    ''' The splitter can only be used while the content is expanded.
    ''' </summary>
    Private Sub actExpander_Expanded() Handles actExpander.Expanded
        Try
            actSplitter.IsEnabled = True
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actExpander_Collapsed() Handles actExpander.Collapsed
        Try
            actSplitter.IsEnabled = False
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' GotFocus bubbles, so focusing any element inside this panel selects it through the page.
    ''' </summary>
    Private Sub ClassUnterseiteBasis_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Try
            If actFormularSeite Is Nothing Then Exit Sub
            actFormularSeite.doSelectUnterseite(Me)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' This is a one-shot request to move focus to the expander after the next layout pass.
    ''' </summary>
    Public actSetFocusOnLayoutUpdated As Boolean = False
    Private Sub ClassUnterseiteBasis_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LayoutUpdated
        Try
            ' The flag is reset before Focus is called, so any layout that focusing triggers does
            ' not focus the expander again.
            If Not actSetFocusOnLayoutUpdated Then Exit Sub
            actSetFocusOnLayoutUpdated = False
            actExpander.Focus()
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' LostFocus also bubbles up from inner elements, so moving focus between two of them clears
    ''' the selection and GotFocus then sets it again.
    ''' </summary>
    Private Sub ClassUnterseiteBasis_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try
            If actFormularSeite Is Nothing Then Exit Sub
            actFormularSeite.doSelectUnterseite(Nothing)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub
#End Region

 End Class
