' Drives a WPF progress display for a long-running operation: a status label, a progress bar and
' optionally a window whose content is disabled while the work runs. Callers report progress
' through updateBasis. It first checks for a pending cancel request, then lets eventUpdate
' subscribers abort, then sends the label text and the bar value to each control's dispatcher.
' Trying to close the window only flags a cancel request, which the next updateBasis call turns
' into a yes/no question. ende re-enables the window content, clears the display and raises
' fertig.
Option Compare Text
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports elteTra.ModulTrace
Imports elteTra.ModulMeldung
Imports elteTra.ClassFortschritt
Imports elteTra.ModulWpf
Imports System.Windows.Threading

' Ein Fortschrittsfenster, wenn man einer Klasse übergibt und die Methoden setAnzahl() und update() aufruft.
Public Class ClassFortschrittEx
    Inherits ClassFortschritt

    'Variablen für Fortschrittsanzeige
    Public actStatusLabel As Label
    Public actProgBar As ProgressBar
    ''' <summary>
    ''' Declared WithEvents so actWindow_Closing stays attached while a window is held; ende sets it
    ''' to Nothing, which detaches the handler and lets the window close normally.
    ''' </summary>
    Private WithEvents actWindow As Window
    ''' <summary>
    ''' Set by the Closing handler and reset by the next updateBasis call, so all close attempts
    ''' between two updates lead to one confirmation question.
    ''' </summary>
    Private actAnhalten As Boolean = False   ' sobald der Vorgang auf Anhalten gestellt ist

    'Property für OffsetValue um Progessbar in Gruppen durchzuführen
    Private actOffsetVal As Double = 0
    ''' <summary>
    ''' Added to every value shown on the bar, so several groups of work can share one bar: with
    ''' offset 40 and nr 5 the bar shows 45.
    ''' </summary>
    Public Overrides Property actOffset As Double
        Set(offsVal As Double)
            actOffsetVal = offsVal
        End Set
        Get
            Return actOffsetVal
        End Get
    End Property

    'Event für Benutzeraktionen / abbruch
    Public Event eventUpdate(ByVal nr As Double, ByVal info As String, ByRef abbruch As Boolean)

    ' neuere Konstruktor mit Label und Progressbar ohne Behandlung von AOs
    Public Sub New(ByVal statusLabel As Label, ByVal progBar As ProgressBar, Optional ByVal fenster As Window = Nothing, Optional ByVal anzahl As Integer = Nothing)
        ' anzahl defaults to 0, which leaves the maximum untouched. Only the window content is
        ' disabled, so the user can still try to close the window and start the cancel flow.
        Try
            actStatusLabel = statusLabel : actProgBar = progBar : actWindow = fenster : Me.actAnzahl = anzahl
            If anzahl > 0 Then doSetCount()
            If fenster IsNot Nothing Then
                Dim wp As UIElement = CType(fenster.Content, UIElement)
                If wp IsNot Nothing Then wp.IsEnabled = False
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Setzt die Anzahl des Progresscontrols
    '***********************************************************************************
    Public Overrides Sub updateCount()
        Try
            ' Dispatcher.Invoke runs doSetCount synchronously on the bar's thread, so the caller
            ' continues only after the bar has been reset to 0 with the new maximum.
            If actProgBar IsNot Nothing Then actProgBar.Dispatcher.Invoke(New Action(AddressOf doSetCount))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Die Anzahl muss innerhalb des Dispatcher Invokes gesetzt werden
    '***********************************************************************************
    Public Sub doSetCount()
        Try
            If actProgBar IsNot Nothing Then
                actProgBar.Value = 0 : actProgBar.Maximum = actAnzahl
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Wandelt die Statusanzeige innerhalb des Formulars um
    '***********************************************************************************
    Private Sub setStatusLabelContent(ByVal info As String)
        Try
            If actStatusLabel IsNot Nothing Then
                ' Background priority runs the change after higher-priority dispatcher work such
                ' as input and rendering; Invoke still waits until it is done.
                actStatusLabel.Dispatcher.Invoke(New Action(Of String)(AddressOf doSetStatusLabelContent), DispatcherPriority.Background, info)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Die Statusanzeige muss innerhalb des Dispatcher Invokes geändert werden
    '***********************************************************************************
    Private Sub doSetStatusLabelContent(ByVal info As String)
        Try
            ' A WPF Label treats a single underscore as an access-key marker, so each underscore
            ' is doubled to show literally: "a_b" becomes "a__b".
            If info.Contains("_") Then info = info.Replace("_", "__")
            actStatusLabel.Content = info
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Setzt den ProgressbarValue
    '***********************************************************************************
    Private Sub setProgbarValue(ByVal value As Double)
        Try
            If actProgBar IsNot Nothing Then actProgBar.Dispatcher.Invoke(New Action(Of Double)(AddressOf doSetProgbarValue), DispatcherPriority.Background, value)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Der ProgressbarValue muss innerhalb des Dispatcher Invokes gesetzt werden
    '***********************************************************************************
    Private Sub doSetProgbarValue(ByVal value As Double)
        Try
            actProgBar.Value = value + actOffset
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '***********************************************************************************
    '   Arbeitsplatt freischalten
    '***********************************************************************************
    Private Sub activateWindow()
        Try
            If actWindow IsNot Nothing Then actWindow.Dispatcher.Invoke(New Action(AddressOf doActivateWindow))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub doActivateWindow()
        Try
            Dim ctrl As UIElement = CType(actWindow.Content, UIElement)
            If ctrl IsNot Nothing Then ctrl.IsEnabled = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub actWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles actWindow.Closing
        Try
            ' Cancelling keeps the window open; the question is asked later, in updateBasis, not
            ' inside this event.
            e.Cancel = True : actAnhalten = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' aktuellen Inhalt auf die Statuszeile schreiben und schiebinden
    Public Overrides Sub updateBasis(ByVal nr As Double, ByVal info As String, ByRef abbruch As Boolean)
        Try
            ' Answering No clears the request and the update continues normally.
            If actAnhalten Then
                actAnhalten = False
                actAbbruch = (ModulMeldung.actMeldung.showMeldung("Wollen Sie den Vorgang wirklich abbrechen?", "", MessageBoxResult.Yes, MessageBoxButton.YesNo, True, True, EventLogEntryType.Information, MessageBoxImage.None) = MessageBoxResult.Yes)
                If actAbbruch Then ende() : Exit Sub
            End If
            ' Subscribers get actAbbruch ByRef and may set it to True to end the run. The label
            ' changes only for non-empty info, while the bar is always set.
            RaiseEvent eventUpdate(nr, info, actAbbruch) : If actAbbruch Then ende() : Exit Sub
            If info <> "" Then setStatusLabelContent(info)
            setProgbarValue(nr)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Event fertig(ByVal erg As Boolean)


    '***********************************************************************************
    '   bei einem AO löscht die Ende-Funktion automatisch den Inhalt vom Label
    '***********************************************************************************
    Public Overrides Sub ende()
        Try
            ' The window content is re-enabled before actWindow is cleared, because activateWindow
            ' needs the reference. The bar ends at actOffset, since doSetProgbarValue adds the
            ' offset to 0.
            activateWindow() : actWindow = Nothing : setStatusLabelContent("") : setProgbarValue(0)
            ' erg is True for a normal end and False after an abort.
            RaiseEvent fertig(Not actAbbruch)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' alles auf null setzen
    Public Overrides Sub reset()
        Try
            ' The offset is cleared first, so the following setProgbarValue(0) really puts the bar
            ' at 0.
            actOffset = 0 : setStatusLabelContent("") : setProgbarValue(0)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
