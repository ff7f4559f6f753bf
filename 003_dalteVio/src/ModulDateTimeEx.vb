Option Compare Text
Option Strict Off

Imports elteTra

Public Module ModulDateTimeEx

    ''' <summary>
    ''' Turns any input into a nullable Date. It returns Nothing when the input is Nothing, is not a
    ''' date, or raises an exception, because checkDate is only assigned at the end of the Try
    ''' block.
    ''' </summary>
    Public Function checkDate(ByVal dateToCheck As Object,
                              Optional ByVal nullDate As Date? = Nothing,
                              Optional ByVal nullTime As TimeSpan? = Nothing,
                              Optional ByVal dateOffset As Date? = Nothing,
                              Optional ByVal sourcetimezone As String = "") As Date?
        ' Stays Nothing on every early exit.
        Dim gechecketDatum As Date? = Nothing

        Try

            If dateToCheck Is Nothing Then Exit Function

            'falls ein DateOffset angegeben wurde, dann wird dieses zu dem Datum addiert
            If (istGanzeZahl(nzStr(dateToCheck), True) And dateOffset IsNot Nothing) Then dateToCheck = dateOffset.Value.AddDays(CInt(dateToCheck))
            ' A whole-number input given together with dateOffset has already become that offset
            ' plus that many days, so 5 gives the offset five days later. Every value must then
            ' pass IsDate.
            If Not IsDate(dateToCheck) Then Exit Function
            ' Later on, a value equal to nullDate becomes Nothing. A time of day equal to nullTime
            ' is subtracted, so only midnight of that day remains.
            gechecketDatum = CDate(dateToCheck)

            'falls ein SourceTimeZone angegeben wurde, dann wird dieses in nach lokal konvertiert
            If sourcetimezone <> "" Then gechecketDatum = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(gechecketDatum.Value, sourcetimezone, TimeZoneInfo.Local.Id)

            'konvertiert um zweistellige Jahre in vierstellige
            With gechecketDatum.Value
                ' Rewrites implausible years: 25 becomes 1925, 199 becomes 1990 and 1024 becomes
                ' 1924, while 1753 and later stay as they are. The rebuilt value keeps only the
                ' date, so any time of day is dropped before the nullDate and nullTime checks.
                If .Year < 176 Then
                    gechecketDatum = New Date(1900 + .Year, .Month, .Day)
                ElseIf .Year <= 200 Then
                    gechecketDatum = New Date(.Year * 10, .Month, .Day)
                ElseIf .Year < 1753 Then
                    gechecketDatum = New Date(1900 + .Year Mod 100, .Month, .Day)
                End If
            End With

            'das Datum soll auf das Nulldetum == ein leeres Datum werden
            If nullDate IsNot Nothing Then If nullDate = gechecketDatum Then gechecketDatum = Nothing

            'die Zeit soll auf die Null-Zeit === ein leeres Datum werden 
            If (nullTime IsNot Nothing AndAlso gechecketDatum IsNot Nothing AndAlso gechecketDatum.Value.TimeOfDay = nullTime) Then gechecketDatum = gechecketDatum.Value.Subtract(nullTime)

            'bereinigtes Datum zurückgeben
            checkDate = gechecketDatum

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' formatiert ein Datums-Eingabe
    ''' </summary>
    ''' <param name="datum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function formatDatum(datum As String) As String
        ' Starts with the input, so input that is not a whole number and unsupported lengths are
        ' returned unchanged.
        formatDatum = datum

        Try

            Dim tag, monat, jahr As String

            ' The Then branch is empty, so only whole numbers are reformatted.
            If Not istGanzeZahl(datum, False) Then

            Else

                ' The digit count picks the parts. With 1 or 2 digits the input is the day in the
                ' current month and year, so "7" gives "07." plus those. With 4 digits it is day
                ' and month, so "0503" gives "05.03." plus the current year. With 6 digits a
                ' two-digit year is added and expanded by the current culture's calendar. With 8
                ' digits the year is taken as written. Day and month are not range-checked.
                Select Case datum.Length
                    Case 1, 2
                        tag = CIntX(datum).ToString("00")
                        monat = Today.Month.ToString("00")
                        jahr = nzStr(System.Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(Today.Year))

                    Case 4
                        tag = Left(datum, 2)
                        monat = Mid(datum, 3, 2)
                        jahr = nzStr(System.Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(Today.Year))

                    Case 6
                        tag = Left(datum, 2)
                        monat = Mid(datum, 3, 2)
                        jahr = nzStr(System.Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(nzInt(Mid(datum, 5))))

                    Case 8
                        tag = Left(datum, 2)
                        monat = Mid(datum, 3, 2)
                        jahr = Mid(datum, 5)

                    Case Else
                        Exit Function

                End Select

                formatDatum = tag & "." & monat & "." & jahr

            End If

        Catch ex As Exception
            ' The error is reported and the unchanged input is returned.
            showError(ex, 0, "")
        End Try

    End Function

End Module
