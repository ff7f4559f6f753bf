' A dialog for choosing one date, using a date picker and a calendar that mirror each other. The
' constructor defaults the start date to today, clamps it into the optional minimum and maximum,
' and limits both controls to that range. Each change handler copies its selection to the other
' control and stops when both already match, so the copying does not bounce back and forth. OK
' stores the picker's date in actDatum and Cancel clears it. DialogResult is never set, so the
' caller has to check actDatum.
Option Compare Text

Imports elteTra.ModulMeldung
Imports dalteVio.ModulWindow
Partial Public Class FormularDatumAuswahl

    ''' <summary>
    ''' Stays Nothing after Cancel, after closing by the title bar, or after OK with an empty
    ''' picker.
    ''' </summary>
    Public actDatum As Date? = Nothing


#Region "Konstruktor/Destruktor"
    Public Sub New(ByVal info As String, ByVal datum As Date?, Optional ByVal minDatum As Date? = Nothing, Optional ByVal maxDatum As Date? = Nothing)
        Try
            InitializeComponent()
            checkWindowSize(Me, "FormularDatumAuswahl", True, False, 0)
            If info = "" Then info = "Datum wählen ..."
            Me.actInfo.Text = info
            ' Example: datum Nothing with minDatum tomorrow first becomes today, then tomorrow
            ' through the minimum check.
            If Not datum.HasValue Then datum = Today
            If minDatum.HasValue Then
                If datum.Value < minDatum.Value Then datum = minDatum
                Me.actKalender.DisplayDateStart = minDatum
                Me.actDatumAuswahl.DisplayDateStart = minDatum
            End If
            If maxDatum.HasValue Then
                ' The maximum is checked after the minimum, so if minDatum is later than maxDatum
                ' the start date ends up at maxDatum.
                If datum.Value > maxDatum.Value Then datum = maxDatum
                Me.actKalender.DisplayDateEnd = maxDatum
                Me.actDatumAuswahl.DisplayDateEnd = maxDatum
            End If
            Me.actDatumAuswahl.SelectedDate = datum
        Catch e As Exception
            showError(e, 0, "")
        End Try
    End Sub

    Private Sub FormularDatumAuswahl_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "FormularDatumAuswahl", False, False, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region


#Region "Steuerelement-Eigenschaften & -Methoden"
    Private Sub actDatumAuswahl_SelectedDateChanged() Handles actDatumAuswahl.SelectedDateChanged
        Try
            ' If either date is Nothing, the lifted comparison yields Nothing, which If treats as
            ' False, so the copy still runs.
            If Me.actKalender.SelectedDate = Me.actDatumAuswahl.SelectedDate Then Exit Sub
            Me.actKalender.SelectedDate = Me.actDatumAuswahl.SelectedDate
            ' Moves the calendar view to the month of the typed or picked date.
            If Me.actDatumAuswahl.SelectedDate.HasValue Then Me.actKalender.DisplayDate = Me.actDatumAuswahl.SelectedDate.Value
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actKalender_SelectedDatesChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles actKalender.SelectedDatesChanged
        Try
            ' Without this check, the copy would fire the picker's handler, which would copy the
            ' date straight back.
            If Me.actKalender.SelectedDate = Me.actDatumAuswahl.SelectedDate Then Exit Sub
            Me.actDatumAuswahl.SelectedDate = Me.actKalender.SelectedDate
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            ' With an empty picker, actDatum keeps its current value, which is Nothing unless it
            ' was set from outside.
            If Me.actDatumAuswahl.SelectedDate.HasValue Then Me.actDatum = Me.actDatumAuswahl.SelectedDate.Value
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try
            Me.actDatum = Nothing
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

End Class
