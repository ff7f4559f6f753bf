Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

''' <summary>
''' Ein Expander, der ein Kopf und ein Inhalt hat
''' </summary>
''' <remarks></remarks>
Public Class ClassExpander
    Inherits Border


    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Der Expander ist aufgeklappt
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Event Expanded()

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Der Expander ist zugeklappt
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Event Collapsed()

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' der Zustand des Expanders soll changed werden...
    ''' </summary>
    ''' <param name="flagExpanding">auf'klappen oder zu'klappen?</param>
    ''' <param name="abbruch">auf True setzen, um den change zu verhindern.</param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Event previewChangeExpanded(ByVal flagExpanding As Boolean, ByRef abbruch As Boolean)

    '''<summary>
    ''' Der untere Teil des Expanders, der Inhalt
    ''' </summary>
    '''<remarks></remarks>
    Public actContentPanel As New DockPanel

    '''<summary>
    ''' Der obere Teil des Expanders, der Kopfteil
    ''' </summary>
    '''<remarks></remarks>
    Public WithEvents actKopfPanel As New DockPanel

    '''<summary>
    ''' Ein Bild für das Icon
    ''' </summary>
    '''<remarks></remarks>
    Public actInfoImage As ClassImage = Nothing

    '''<summary>
    ''' Ein Label für den erklärenden Text
    ''' </summary>
    '''<remarks></remarks>
    Public actTextLabel As ClassLabel = Nothing

    '''<summary>
    ''' Der anzuzeigende Bereich, den der Expander überdeckt...
    ''' </summary>
    ''' <remarks></remarks>
    Public actContent As FrameworkElement = Nothing

    ''' -----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Konstruktor für die Klasse Expander
    ''' </summary>
    ''' <param name="styleSet"></param>
    ''' <param name="text"></param>
    ''' <param name="bildIndex"></param>
    ''' <param name="textStyle"></param>
    ''' <param name="istGeöffnet">True, wenn der Expander im aufgeklappten Zustand erzeugt werden soll.</param>
    ''' <param name="inhalt">Der  Inhalt, der im Containter angezeigt werden soll.</param>
    ''' <param name="dx"></param>
    ''' <param name="ausrichtungX"></param>
    ''' <param name="kopf"></param>
    ''' <param name="animate"></param>
    ''' <param name="showIcons">falls true, sind die Icons aktiv</param>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------
    Sub New(ByVal styleSet As ClassStyleSet,
            ByVal text As String,
            Optional ByVal bildIndex As String = "55",
            Optional ByVal textStyle As ClassTextStyle = Nothing,
            Optional ByVal istGeöffnet As Boolean = True,
            Optional ByVal inhalt As FrameworkElement = Nothing,
            Optional ByVal dx As Double = 0.0,
            Optional ByVal ausrichtungX As HorizontalAlignment = HorizontalAlignment.Left,
            Optional ByVal kopf As FrameworkElement = Nothing,
            Optional ByVal animate As Boolean = True,
            Optional ByVal showIcons As Boolean = True)

        ' Errors go to showError and are not rethrown, so a failing step leaves the expander
        ' partly built instead of throwing from New.
        Try
            If textStyle Is Nothing Then textStyle = styleSet.getTextStylex(ClassStyleSet.typTextStyles.styleStandardExpander)
            ' A width of 0 means no width is set, and the border sizes to its content.
            If dx <> 0.0 Then
                Width = dx
            End If
            Me.Child = actContentPanel

            '***************************************
            'Kopf zusammenbauen
            actKopfPanel.Background = textStyle.actBackgroundBrush
            ' The header is docked to the top and added first. Content added later becomes the
            ' last child and fills the rest of the DockPanel.
            DockPanel.SetDock(actKopfPanel, Dock.Top)
            actContentPanel.Children.Add(actKopfPanel)

            ' With a custom header, bildIndex, text and ausrichtungX are ignored. actInfoImage
            ' and actTextLabel then stay Nothing, so setImage does nothing.
            If Not kopf Is Nothing Then
                'Spezieller Kopf vorgegeben
                actKopfPanel.Children.Add(kopf)
            Else
                'Stander-Kopfteil
                If bildIndex <> "" Then
                    ' The header icon is 16 by 16 and animates on hover when animate is True.
                    actInfoImage = New ClassImage(bildIndex, 16, 16, animate)
                    actInfoImage.Margin = New Thickness(2, 0, 2, 0)
                    DockPanel.SetDock(actInfoImage, Dock.Left)
                    actKopfPanel.Children.Add(actInfoImage)
                End If

                actTextLabel = New ClassLabel(text, ausrichtungX, textStyle)
                ' Clears the 2-unit horizontal padding that ClassLabel sets, so the text sits
                ' right next to the icon.
                actTextLabel.Padding = New Thickness(0, 0, 0, 0)
                actKopfPanel.Children.Add(actTextLabel)

            End If

            ' The field is set directly, bypassing IsExpanded, so no previewChangeExpanded,
            ' Expanded or Collapsed is raised during construction. It must be set before
            ' content so that the content setter shows or hides the new content to match.
            actIsExpanded = istGeöffnet
            content = inhalt

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' den Inhalt hinzufügen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public Property content As FrameworkElement
        Get
            Return actContent

        End Get
        Set(value As FrameworkElement)
            ' Only one content is held at a time, and the old one is removed from the panel
            ' first. Assigning Nothing just removes it.
            If actContent IsNot Nothing Then
                actContentPanel.Children.Remove(actContent)
                actContent = Nothing
            End If

            ' The new content is added after the header, so it is the last child and fills the
            ' remaining space. Its visibility is applied at once to match the current state.
            If value IsNot Nothing Then
                actContentPanel.Children.Add(value)
                actContent = value
                updateVisiblity()
            End If

        End Set

    End Property

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' die Sichtbarkeit des Inhalts update
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private Sub updateVisiblity()
        Try
            ' With no content there is nothing to hide, but the state is still kept in
            ' actIsExpanded.
            If actContent Is Nothing Then Return
            If actIsExpanded Then
                'Den Inhalt anzeigen
                actContent.Visibility = Visibility.Visible
            Else
                'Den Inhalt ausblenden
                actContent.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' der Zustand des Expanders
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private actIsExpanded As Boolean = True
    Public Property IsExpanded As Boolean
        Get
            Return actIsExpanded

        End Get
        Set(value As Boolean)
            ' Handlers get the target state and may set the ByRef flag to cancel. When
            ' cancelled, neither the state nor the visibility changes, and no Expanded or
            ' Collapsed is raised. The value is not compared with the current one, so
            ' assigning the same value still raises all events.
            Dim flagAbbruch = False
            RaiseEvent previewChangeExpanded(value, flagAbbruch)
            If flagAbbruch Then Return

            actIsExpanded = value
            updateVisiblity()

            If value = True Then
                RaiseEvent Expanded()
            Else
                RaiseEvent Collapsed()
            End If

        End Set

    End Property

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' er kann auf- und zugeklappt werden, wenn er angeclickt wurde...
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private Sub actKopfPanel_MouseLeftButtonDown(sender As Object,
                                                 e As Input.MouseButtonEventArgs) _
        Handles actKopfPanel.MouseLeftButtonDown
        Try
            ' Marks the click as handled so it does not bubble on to enclosing elements. A
            ' click anywhere in the header, icon and label included, toggles the state.
            e.Handled = True
            IsExpanded = Not IsExpanded

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' setzt das Bild
    ''' </summary>
    ''' <param name="bildIndex"></param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Sub setImage(ByVal bildIndex As String)
        Try
            ' There is nothing to update when the expander was built with a custom header or
            ' an empty bildIndex.
            If actInfoImage Is Nothing Then Return

            actInfoImage.Source = ModulIcons.getIcon(bildIndex)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
