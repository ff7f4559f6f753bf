' Steps a fully saturated color around the hue circle (red, yellow, green, cyan, blue, magenta,
' then red again), one channel at a time, and returns the current opaque color. nextColor moves a
' channel in steps of 16, so each of the six phases takes 16 calls and the cycle repeats every 96
' calls.
Imports elteTra.ModulMeldung

Public Class ClassStatistikFarbe
    ''' <summary>
    ''' Phase 1 to 6; it selects which channel nextFarbe changes and in which direction.
    ''' </summary>
    Private zustand As Integer = 1
    Private r As Integer = 255
    Private g As Integer = 0
    Private b As Integer = 0

    Public Sub nextFarbe()
        '
        Try
            Select Case Me.zustand
                Case 1 '255   0   0 --> 255 255   0 (g erhöhen, max. 255)
                    nextColor(Me.zustand, Me.g, 1)
                Case 2 '255 255   0 -->   0 255   0 (r erniedrigen, min. 0)
                    nextColor(Me.zustand, Me.r, -1)
                Case 3 '  0 255   0 -->   0 255 255 (b erhöhen, max. 255)
                    nextColor(Me.zustand, Me.b, 1)
                Case 4 '  0 255 255 -->   0   0 255 (g erniedrigen, min. 0)
                    nextColor(Me.zustand, Me.g, -1)
                Case 5 '  0   0 255 --> 255   0 255 (r erhöhen, max. 255)
                    nextColor(Me.zustand, Me.r, 1)
                Case 6 '255   0 255 --> 255   0   0 (b erniedrigen, min. 0)
                    nextColor(Me.zustand, Me.b, -1)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function getFarbe() As Windows.Media.Color
        Try
            ' Alpha is 255, so the color is always opaque.
            Return Windows.Media.Color.FromArgb(255, CByte(Me.r), CByte(Me.g), CByte(Me.b))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class
