Option Compare Text

Public Module ModulDateTime

    ''' <summary>
    ''' Precision levels for getDatum; each drops the named part and everything finer, so
    ''' ohneMinuten keeps only the date and the hour.
    ''' </summary>
    Enum typRückgabeDatum
        komplett = 0
        ohneMinuten = 1
        ohneSekunden = 2
        ohneMilliSekunden = 3
        ohneUhrzeit = 4
    End Enum

    ''' <summary>
    ''' Vergleicht 2 Datumswerte miteinander (Hier wird es auf bestimmte zu berücksichtigende Genauigkeitsbereiche angepaßt
    ''' </summary>
    ''' <param name="date1">Datum 1</param>
    ''' <param name="date2">Datum 2</param>
    ''' <returns>1 -> >, 0 -> =, -1 -> <</returns>
    ''' <remarks>1000|20|25|060303</remarks>
    Public Function doCompareDatum(ByVal date1 As Date?, ByVal date2 As Date?, ByVal typ As typRückgabeDatum) As Integer
        doCompareDatum = 0
        Try
            ' A missing date sorts before any value, and two missing dates are equal.
            If Not date1.HasValue And Not date2.HasValue Then
                doCompareDatum = 0 ' beide Nothing -> gleich
                Exit Function
            ElseIf Not date1.HasValue And date2.HasValue Then
                doCompareDatum = -1  ' erster null, zweiter nicht-null -> erster < zweiter
                Exit Function
            ElseIf date1.HasValue And Not date2.HasValue Then
                doCompareDatum = 1  ' erster nicht null, zweiter nothing -> erster > zweiter
                Exit Function
            End If

            ' Both values are cut to the same precision before comparing, e.g. with ohneSekunden
            ' 10:15:59 and 10:15:02 are equal.
            Dim datum1 = getDatum(date1.Value, typ)
            Dim datum2 = getDatum(date2.Value, typ)

            ' Only the sign of the result is meaningful; on an exception the result stays 0 and
            ' reads as equal.
            doCompareDatum = Date.Compare(datum1, datum2)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Vergleicht 2 Datumswerte miteinander
    ''' </summary>
    ''' <param name="date1">Datum 1</param>
    ''' <param name="date2">Datum 2</param>
    ''' <returns>True bei Gleichheit</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function compareDatum(ByVal date1 As Date, ByVal date2 As Date) As Boolean
        compareDatum = False
        Try
            ' Only the calendar day is compared.
            compareDatum = doCompareDatum(date1, date2, typRückgabeDatum.ohneUhrzeit) = 0
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Vergleicht 2 Datumswerte mit Uhrzeit miteinander (ohne Milisekunden)
    ''' </summary>
    ''' <param name="date1">Datum 1</param>
    ''' <param name="date2">Datum 2</param>
    ''' <returns>True bei Gleichheit</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function compareDatumZeit(ByVal date1 As Date, ByVal date2 As Date) As Boolean
        compareDatumZeit = False
        Try
            compareDatumZeit = doCompareDatum(date1, date2, typRückgabeDatum.ohneMilliSekunden) = 0
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' liefert TRUE/FALSE je nach Ergebnis der Selektion
    ''' </summary>
    ''' <param name="date1">Datum-1-Wert</param>
    ''' <param name="date2">Datum-2-Wert</param>
    ''' <param name="inklUhrzeit">falls true, Uhrzeit (ohne Milisekunden) mit berücksichtigen (false = default)</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function dateIsEqual(ByVal date1 As Date?, ByVal date2 As Date?, Optional ByVal inklUhrzeit As Boolean = False) As Boolean
        dateIsEqual = False
        Try
            Dim typ As typRückgabeDatum
            If inklUhrzeit Then typ = typRückgabeDatum.ohneMilliSekunden Else typ = typRückgabeDatum.ohneUhrzeit
            dateIsEqual = doCompareDatum(date1, date2, typ) = 0
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Vergleicht 2 Datumswerte mit Uhrzeit miteinander (ohne Milisekunden)
    ''' </summary>
    ''' <param name="date1">Datum 1</param>
    ''' <param name="date2">Datum 2</param>
    ''' <returns>1 -> >, 0 -> =, -1 -> <</returns>
    Public Function compareDatumOhneMilliSekunden(ByVal date1 As Date, ByVal date2 As Date) As Integer
        compareDatumOhneMilliSekunden = 0
        Try
            compareDatumOhneMilliSekunden = doCompareDatum(date1, date2, typRückgabeDatum.ohneMilliSekunden)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Vergleicht 2 Datumswerte miteinander oder auch 2 mit Uhrzeit und Minuten (ohne Sekunden und Milisekunden)
    ''' </summary>
    ''' <param name="date1">Datum 1</param>
    ''' <param name="date2">Datum 2</param>
    ''' <returns>1 -> >, 0 -> =, -1 -> <</returns>
    Public Function compareDatumOhneSekunden(ByVal date1 As Date, ByVal date2 As Date) As Integer
        compareDatumOhneSekunden = 0
        Try
            compareDatumOhneSekunden = doCompareDatum(date1, date2, typRückgabeDatum.ohneSekunden)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' liefert das Datum auf die gewünschte Genauigkeit gekürzt
    ''' </summary>
    ''' <param name="datum">Datum</param>
    ''' <param name="typ">Genauigkeit</param>
    ''' <returns>gekürzter Datumswert</returns>
    Public Function getDatum(ByVal datum As Date, ByVal typ As typRückgabeDatum) As Date
        ' On an exception MinValue is returned.
        getDatum = Date.MinValue
        Dim millisekunde As Integer
        Dim sekunde As Integer
        Dim minute As Integer
        Dim stunde As Integer
        Try
            Select Case typ
                Case typRückgabeDatum.komplett
                    millisekunde = datum.Millisecond
                    sekunde = datum.Second
                    minute = datum.Minute
                    stunde = datum.Hour
                Case typRückgabeDatum.ohneUhrzeit
                    millisekunde = 0
                    sekunde = 0
                    minute = 0
                    stunde = 0
                Case typRückgabeDatum.ohneMinuten
                    millisekunde = 0
                    sekunde = 0
                    minute = 0
                    stunde = datum.Hour
                Case typRückgabeDatum.ohneSekunden
                    millisekunde = 0
                    sekunde = 0
                    minute = datum.Minute
                    stunde = datum.Hour
                Case typRückgabeDatum.ohneMilliSekunden
                    millisekunde = 0
                    sekunde = datum.Second
                    minute = datum.Minute
                    stunde = datum.Hour
            End Select

            ' The new value has DateTimeKind Unspecified whatever the input's Kind, and ticks
            ' below one millisecond are dropped even for komplett; an unlisted typ leaves all time
            ' parts 0.
            getDatum = New Date(datum.Year, datum.Month, datum.Day, stunde, minute, sekunde, millisekunde)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' liefert die aktuelle Zeit ohne Millisekunden
    ''' </summary>
    ''' <returns>Datumswert</returns>
    ''' <remarks></remarks>
    Public Function nowX() As Date
        nowX = Date.MinValue
        Try
            Dim dat As Date = Now
            ' Cut to whole seconds so it matches values compared with ohneMilliSekunden; the
            ' result has DateTimeKind Unspecified.
            nowX = New Date(dat.Year, dat.Month, dat.Day, dat.Hour, dat.Minute, dat.Second)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Liefert eine Uhrzeit (HH:mm) aus verschiedenem String-Typen zurück wenn das Format erkannt wurde sonst den übergebenen String
    ''' </summary>
    ''' <param name="uhrzeit">Zeichenfolge, die eine Uhrzeit repräsentieren sollte</param>
    ''' <returns>HH:mm oder übergebener String</returns>
    ''' <remarks></remarks>
    Public Function formatUhrzeit(ByVal uhrzeit As String) As String
        Dim formats() As String = {"HH:mm", "H:mm", "HHmm"}
        ' Assigned before padding, so unrecognised input comes back exactly as given.
        formatUhrzeit = uhrzeit
        Try
            ' Three-digit input is padded to HHmm: a first digit above 2 can only start a
            ' one-digit hour, so "930" becomes "0930" and 09:30; otherwise a zero is appended, so
            ' "130" becomes "1300" and 13:00.
            If uhrzeit.Length = 3 Then
                If nzInt(Left(uhrzeit, 1)) > 2 Then
                    uhrzeit = uhrzeit.PadLeft(4, "0"c)
                Else
                    uhrzeit = uhrzeit.PadRight(4, "0"c)
                End If
            End If
            Dim dat As DateTime
            ' H:mm also accepts single-digit hours such as "9:30"; HHmm needs exactly four digits.
            If DateTime.TryParseExact(uhrzeit, formats, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AssumeLocal, dat) Then
                formatUhrzeit = Format(dat, "HH:mm")
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' liefert aus einer stirng-Darstellung eines Datums einen neuen Datumswert oder leer bei Problemen
    ''' Datumsformat:
    ''' Umrechnung gewisser Strings je nach gewünschtem Typ in einen Datums-Wert
    ''' </summary>
    ''' <param name="datumToConvert">zu wandelnder Datumssting</param>
    ''' <param name="dateTimeFormat">falls gesetzt, wird der Datumsstring exakt nach diesem Format gelesen</param>
    ''' <returns>Datumwert oder nothing</returns>
    ''' <remarks>https://msdn.microsoft.com/en-us/library/8kb3ddd4(v=vs.110).aspx</remarks>
    Public Function convertDateTime(ByVal datumToConvert As String, Optional ByVal dateTimeFormat As String = "") As DateTime?
        convertDateTime = Nothing
        Try
            Dim resc As DateTime
            ' Both branches return Nothing on failure without an error dialog; in the exact branch
            ' a Nothing provider makes TryParseExact use the current culture.
            If dateTimeFormat = "" Then
                ' letztendlich wird hier Culture-abhängig eine Konvertierung testweise vorgenommen (bspw. deutsches Format bei deutschen Sprache-/Land-Einstellungen
                If DateTime.TryParse(datumToConvert, resc) Then
                    convertDateTime = resc
                End If
            Else
                ' man kann auch von einem bekannten Format (dateTimeFormat) gemäß bestimmten Vorgaben versuchen Datumswert zu extrahieren (bspw. in hhmmss)
                If DateTime.TryParseExact(datumToConvert, dateTimeFormat, Nothing, Globalization.DateTimeStyles.None, resc) Then
                    convertDateTime = resc
                End If
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' liefert Alter in Jahren aus dem Geburtstag
    ''' </summary>
    ''' <param name="gebDat">Geburtsdatum</param>
    ''' <returns></returns>
    ''' <remarks>1000|20|25|0202307</remarks>
    Public Function alterBestimmen(ByVal gebDat As Date) As Integer
        alterBestimmen = 0
        Try
            ' Geburtstag im aktuellen Jahr
            Dim dat As Date = DateSerial(Today.Year, gebDat.Month, gebDat.Day)
            ' DateSerial rolls 29 February into 1 March in a non-leap year, so such birthdays
            ' count from 1 March. Example: a year difference of 30 with the birthday still ahead
            ' gives 29.
            Dim lj As Integer = Year(Today) - Year(gebDat)
            If dat > Today Then ' Geburtstag noch nicht erreicht
                lj = lj - 1
            End If
            alterBestimmen = lj
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Half-open range: active from beginn inclusive up to ablauf exclusive, with a missing bound
    ''' left open; full date and time are compared, so an ablauf at midnight already excludes that
    ''' whole day.
    ''' </summary>
    Public Function isActivDate(ByVal datum As Date, ByVal beginn As Date?, ByVal ablauf As Date?) As Boolean
        isActivDate = False
        Try
            If ablauf.HasValue Then
                If datum >= ablauf.Value Then Exit Function
            End If
            If beginn.HasValue Then
                If datum < beginn.Value Then Exit Function
            End If
            isActivDate = True
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

End Module
