' Represents a date in the 30/360 commercial day count, where every month has 30 days and every
' year has 360. The constructor sets the day to 30 for day 31 and for the end of February.
' getAnzahlGanzeTage turns year, month and day into one serial day number, and all differences and
' comparison operators work on it. Any comparison with Nothing on either side yields False, and
' caught errors are shown and leave the default result.
Imports elteTra
Public Class ClassDatumKfm

    Private actJahre As Integer
    Private actMonate As Integer
    Private actTage As Integer

    Public Sub New(datum As Date)

        Try

            actJahre = datum.Year
            actMonate = datum.Month
            actTage = datum.Day
            ' February 28 and 29 both become day 30, so in a leap year they compare equal; day 31
            ' of any month also becomes 30.
            If datum.Month = 2 And datum.Day >= 28 Then

                actTage = 30

            ElseIf datum.Day > 30 Then

                actTage = 30

            Else

                actTage = datum.Day

            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Function getDifferenzInGanzenTagen(datum As ClassDatumKfm) As Integer

        getDifferenzInGanzenTagen = 0
        Try

            ' Positive when the argument is later: from January 31 (day 30) to March 1 the result
            ' is (2*30+1) - 30 = 31.
            getDifferenzInGanzenTagen = datum.getAnzahlGanzeTage - Me.getAnzahlGanzeTage

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Function getDifferenzInMonaten(datum As ClassDatumKfm) As Double

        getDifferenzInMonaten = 0.0#
        Try

            ' Gives fractional months: 45 days become 1.5.
            getDifferenzInMonaten = getDifferenzInGanzenTagen(datum) / 30.0#

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Shared Operator >(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            Return datum1.getAnzahlGanzeTage > datum2.getAnzahlGanzeTage

        Catch ex As Exception
            showError(ex)
        End Try

    End Operator

    Public Shared Operator <(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            Return datum1.getAnzahlGanzeTage < datum2.getAnzahlGanzeTage

        Catch ex As Exception
            showError(ex)
        End Try

    End Operator

    Public Shared Operator <=(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            ' For non-null operands this equals count1 <= count2.
            Return Not datum1 > datum2

        Catch ex As Exception
            showError(ex)
        End Try


    End Operator

    Public Shared Operator >=(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            Return Not datum1 < datum2

        Catch ex As Exception
            showError(ex)
        End Try


    End Operator

    Public Shared Operator =(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            Return datum1.getAnzahlGanzeTage = datum2.getAnzahlGanzeTage

        Catch ex As Exception
            showError(ex)
        End Try


    End Operator

    Public Shared Operator <>(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Boolean

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return False

            End If

            ' Because of the null check above, Nothing <> x is False, not True.
            Return Not datum1 = datum2

        Catch ex As Exception
            showError(ex)
        End Try

    End Operator

    Public Shared Operator -(datum1 As ClassDatumKfm, datum2 As ClassDatumKfm) As Integer

        Try

            If datum1 Is Nothing OrElse datum2 Is Nothing Then

                Return 0

            End If

            ' Returns datum2's day count minus datum1's, since getDifferenzInGanzenTagen subtracts
            ' the receiver's count.
            Return datum1.getDifferenzInGanzenTagen(datum2)

        Catch ex As Exception
            showError(ex)
        End Try

    End Operator

    Public Function getAnzahlGanzeTage() As Integer

        getAnzahlGanzeTage = 0
        Try

            ' Year 1, month 1, day 1 gives 1; year 2, month 3, day 15 gives 360 + 60 + 15 = 435.
            getAnzahlGanzeTage = (actJahre - 1) * 360 + (actMonate - 1) * 30 + actTage

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
End Class
