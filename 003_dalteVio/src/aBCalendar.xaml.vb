' A calendar control that colours, bolds and adds tooltips to day buttons, using date lists
' supplied by its host. Each time the month view shows a different month, LayoutUpdated calls
' checkDates. checkDates raises getDatumsListen so handlers can fill three collections keyed by
' short date strings. It then walks the automation peers to reach each day button and style it.
' actYear_Month records the last month handled, so repeated layout passes do no extra work.
' Separately, the mouse-capture overrides release the capture a CalendarItem takes, so a click
' does not leave the calendar holding the mouse.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Automation.Peers
Imports elteTra
Imports System.Collections.Generic

Public Class aBCalendar

    Public Event getDatumsListen(ByVal vonDatum As Date, ByVal bisDatum As Date, ByRef terminliste As Collection, ByRef feiertagsliste As Collection, ByRef ferienliste As Collection)

    Private actTodayButtonVisible As Boolean
    ''' <summary>
    ''' The CalendarItem that last took mouse capture; it is released on each following mouse-up.
    ''' </summary>
    Private actMouseCaptureElement As UIElement
    ''' <summary>
    ''' Year and month of the last decorated month, in "yyyy_MM" form; it is compared against the
    ''' current DisplayDate to skip unchanged months.
    ''' </summary>
    Private actYear_Month As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property IsTodayButtonVisible() As Boolean
        Get
            Return actTodayButtonVisible
        End Get

        Set(ByVal value As Boolean)
            actTodayButtonVisible = value
        End Set
    End Property

    Protected Overrides Sub OnPreviewMouseUp(ByVal e As MouseButtonEventArgs)
        Try
            ' The base handler runs first and capture is released afterwards; the reference is
            ' kept, so later mouse-ups release it again without effect.
            MyBase.OnPreviewMouseUp(e)
            If actMouseCaptureElement IsNot Nothing Then
                actMouseCaptureElement.ReleaseMouseCapture()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Protected Overrides Sub OnGotMouseCapture(ByVal e As MouseEventArgs)
        Try
            MyBase.OnGotMouseCapture(e)

            ' Exact type match, so only a CalendarItem itself is remembered, not another element
            ' or a subclass.
            If e.OriginalSource.GetType Is GetType(CalendarItem) Then
                actMouseCaptureElement = e.OriginalSource
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub selectToday()
        Try
            ' Clearing first leaves today as the only selected date in multi-selection modes;
            ' DisplayDate then brings today's month into view.
            If SelectedDates.Count > 0 Then
                SelectedDates.Clear()
            End If

            SelectedDate = Today()
            DisplayDate = Today()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub aBCalendar_LayoutUpdated(sender As Object, e As System.EventArgs) Handles Me.LayoutUpdated
        Try
            ' Year and decade views show no day buttons, so there is nothing to style.
            If DisplayMode <> CalendarMode.Month Then Exit Sub

            Dim tempYM As String = Format(DisplayDate, "yyyy_MM")

            If tempYM = actYear_Month Then
                Exit Sub
            End If

            ' actYear_Month is left unchanged when checkDates fails, so the next layout pass tries
            ' the same month again.
            If Not checkDates() Then Exit Sub

            actYear_Month = tempYM

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True only after every peer has been visited; it returns False when there are no
    ''' peers or an exception occurs.
    ''' </summary>
    Public Function checkDates() As Boolean
        Dim termin As Color = Color.FromRgb(&HAF, &H33, &H3D)
        Dim grau As Color = Color.FromRgb(&H77, &H77, &H77)
        Dim schwarz As Color = Color.FromRgb(&H33, &H33, &H33)
        Dim colorSonderfarbe As Nullable(Of Color)

        Dim boldterminliste As Collection = New Microsoft.VisualBasic.Collection
        Dim terminliste As Collection = New Microsoft.VisualBasic.Collection
        Dim feiertagsliste As Collection = New Microsoft.VisualBasic.Collection

        checkDates = False
        Try
            Dim peer As UIElementAutomationPeer = New UIElementAutomationPeer(Me)
            Dim peers As List(Of AutomationPeer) = peer.GetChildren()

            If peers Is Nothing Then Exit Function

            Dim obj As Object
            Dim font As FontWeight

            Dim startDatum As Date = New Date(DisplayDate.Year, DisplayDate.Month, 1)
            ' Covers the whole displayed month; for February in a leap year, DaysInMonth gives 29,
            ' so endDatum is the 29th.
            Dim endDatum As Date = New Date(DisplayDate.Year, DisplayDate.Month, DateTime.DaysInMonth(DisplayDate.Year, DisplayDate.Month))

            ' Handlers fill the collections by position: the first lists bold days, the second red
            ' days, the third green days. Keys must match Date.ToShortDateString, and values in
            ' the second and third must be ClassSystemEvent, or the DirectCast throws and the pass
            ' returns False. With no handler, every day gets default styling.
            RaiseEvent getDatumsListen(startDatum, endDatum, boldterminliste, terminliste, feiertagsliste)

            ' durchlaufen aller visuellen Elemente im Kalender 
            For Each p In peers
                ' Peers for month or year buttons and other parts fail these exact type checks and
                ' are skipped.
                If p.GetType.Equals(GetType(CalendarButtonAutomationPeer)) Then
                    If TryCast(p, CalendarButtonAutomationPeer).Owner.GetType Is GetType(CalendarDayButton) Then
                        Dim dayB As CalendarDayButton = TryCast(p, CalendarButtonAutomationPeer).Owner
                        ' The day button's DataContext holds the date it represents.
                        Dim datum As Date = dayB.DataContext

                        obj = Nothing
                        font = FontWeights.Normal


                        colorSonderfarbe = Nothing

                        ' Formatierung fuer Termine                
                        Dim indexTermine As String = datum.ToShortDateString

                        ' The second collection takes precedence: a date present in both gets red
                        ' and its tooltip from there. Bold comes from the first collection
                        ' independently of both.
                        If terminliste.Contains(indexTermine) Then
                            obj = DirectCast(terminliste(indexTermine), ClassSystemEvent).getInfo(True)
                            colorSonderfarbe = Colors.Red
                        ElseIf feiertagsliste.Contains(indexTermine) Then
                            obj = DirectCast(feiertagsliste(indexTermine), ClassSystemEvent).getInfo(True)
                            colorSonderfarbe = Colors.DarkGreen
                        End If

                        ' nur noch fett stellen 
                        If boldterminliste.Contains(indexTermine) Then
                            font = FontWeights.Bold
                        End If

                        ' Days without an entry are grey when IsInactive (outside the displayed
                        ' month) and dark grey otherwise.
                        If colorSonderfarbe Is Nothing Then
                            If dayB.IsInactive Then
                                colorSonderfarbe = grau
                            Else
                                colorSonderfarbe = schwarz
                            End If
                        End If

                        dayB.FontWeight = font
                        ' obj stays Nothing for days without an entry, which removes any tooltip
                        ' left from an earlier pass.
                        dayB.ToolTip = obj


                        ' Requires a SolidColorBrush named selectedText in the day button
                        ' template; if none is found, font and tooltip still apply but the colour
                        ' is not changed.
                        Dim rec As SolidColorBrush = dayB.Template.FindName("selectedText", dayB)

                        If rec IsNot Nothing Then
                            rec.Color = colorSonderfarbe
                        End If

                    End If

                End If
            Next
            checkDates = True
        Catch ex As Exception
            showError(ex)
        End Try


    End Function


End Class
