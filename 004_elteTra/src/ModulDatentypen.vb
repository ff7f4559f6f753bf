Option Compare Text
Option Strict On
Option Explicit On

''' <summary>
''' Option Compare Text makes every string = and Select Case in this module case-insensitive. So
''' "JA", "Nein" and "guid" match the literals below. String.CompareTo in compare is not governed by
''' it.
''' </summary>
Public Module ModulDatentypen

    ''' <summary>
    ''' die möglichen Datentypen eines Datenbankfeldes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum dbFeldTyp

        ''' <summary>
        ''' Zero is the enum's default, so an unset dbFeldTyp is typUnbekannt. getTypFromName also
        ''' returns it for unknown names.
        ''' </summary>
        typUnbekannt = 0

        'Die folgenden Defines der dbFeldTyps und deren Werte stimmem überein
        'mit Access dbFeldTypen

        typText = 1 'Als VB.Datentyp wird "string" angenommen
        typGanzeZahl = 2 'Als VB.Datentyp wird "integer" angenommen
        typDezimalzahl = 3 'Als VB.Datentyp wird "double" angenommen
        typDatum = 4 'Als VB.Datentyp wird "datetime" angenommen
        typJaNein = 5 'Als VB.Datentyp wird "boolean" angenommen
        typMemo = 6
        typUhrzeit = 7
        typWährung = 8 'Als VB.Datentyp wird "double" angenommen
        typDatumUhrzeit = 9 'Als VB.Datentyp wird "datetime"
        typLong = 10 'Als VB.Datentyp wird Int64 = Long angenommen
        typGuid = 11 'GUID (Globally Unique IDentifier) = 16Byte = 128Bit

    End Enum

    ''' <summary>
    ''' liefert einen initialisierten Rückgabewert für verschiedene Datentypen
    ''' </summary>
    ''' <param name="Datentyp">der Datentyp der vorliegenden Daten</param>
    ''' <returns>ein Object oder das Nothing-Objekt</returns>
    ''' <remarks>bei folgenden Datentypen wird das Nothing-Objekt geliefert:
    ''' typDatum 
    ''' typUhrzeit
    ''' typDatumUhrzeit
    ''' </remarks>
    Public Function initData(Datentyp As dbFeldTyp) As Object

        Dim ergObject As Object = Nothing

        Try

            Select Case Datentyp

                Case dbFeldTyp.typGanzeZahl, dbFeldTyp.typLong
                    ' Both typGanzeZahl and typLong get a boxed Integer 0, not an Int64.
                    ergObject = 0

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    ergObject = 0.0

                Case dbFeldTyp.typJaNein
                    ergObject = False

                ' Date types start as Nothing, which isNull reports as empty.
                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ergObject = Nothing

                Case dbFeldTyp.typText, dbFeldTyp.typMemo
                    ergObject = ""

                ' Each call yields a new random GUID, so converting an empty string to typGuid
                ' gives a fresh GUID.
                Case dbFeldTyp.typGuid
                    ' Guid
                    ergObject = Guid.NewGuid()
                ' typUnbekannt leaves the result as Nothing.
                Case Else
                    ' also typUnbekannt
                    ' tue nichts
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


        initData = ergObject

    End Function

    ''' <summary>
    ''' ist das übergebene Datenobjekt mit dem Datentyp 'leer' ?
    ''' </summary>
    ''' <param name="Daten">das vorliegende Datenobjekt</param>
    ''' <param name="Datentyp">der Datentyp der vorliegenden Daten</param>
    ''' <returns>ja/nein</returns>
    ''' <remarks>für die folgenden Objecte mit angegeben Datentyp gilt 'leer' :
    ''' Nothing-Objekt
    ''' typText: ""
    ''' typGanzeZahl: 0
    ''' typDezimalzahl: 0
    ''' typDatum: 00:00:00
    ''' typJaNein: False
    ''' typMemo: ""
    ''' typUhrzeit: 00:00:00
    ''' typWährung: 0
    ''' typDatumUhrzeit: 00:00:00 00:00:00
    ''' </remarks>
    Public Function isNull(Daten As Object, Datentyp As dbFeldTyp) As Boolean

        Dim ergBoolean As Boolean = False
        Dim d As DateTime

        ' Any failed cast is swallowed and yields False, so a value that does not fit the given
        ' type counts as not empty.
        Try

            'prüfen auf Nothing
            If Daten Is Nothing Then
                ergBoolean = True
                GoTo ende
            End If

            'prüfen auf leer
            Select Case Datentyp

                Case dbFeldTyp.typGanzeZahl
                    ergBoolean = (CType(Daten, Integer) = 0)

                Case dbFeldTyp.typLong
                    ergBoolean = (CType(Daten, Int64) = 0)

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    ergBoolean = (CType(Daten, Double) = 0.0)

                Case dbFeldTyp.typDatum
                    '===> bei typDatum nur 00:00:00 prüfen
                    d = CType(Daten, Date)
                    ' typDatum ignores the time of day. DateTime.MinValue (Ticks 0) counts as
                    ' empty, and so does any value on 1 January 1900. So 01.01.1900 14:30 is empty
                    ' here, though typDatumUhrzeit would not call it empty.
                    ergBoolean = ((d.Ticks = 0) OrElse ((d.Year = 1900) And (d.DayOfYear = 1)))

                Case dbFeldTyp.typUhrzeit
                    '===> bei typUhrzeit nur von 00:00:00 ab prüfen
                    d = CType(Daten, Date)
                    ' Only the time of day is checked, so any date at exactly midnight counts as
                    ' empty for typUhrzeit.
                    ergBoolean = (d.TimeOfDay.Ticks = 0)

                Case dbFeldTyp.typDatumUhrzeit
                    '===> bei typDatumUhrzeit auf 00:00:00 00:00:00 prüfen
                    d = CType(Daten, Date)
                    ' For typDatumUhrzeit, 1 January 1900 is empty only at exactly 00:00:00.
                    ' DateTime.MinValue is always empty.
                    ergBoolean = ((d.Ticks = 0) OrElse ((d.Year = 1900) And (d.DayOfYear = 1) And (d.TimeOfDay.Ticks = 0)))

                Case dbFeldTyp.typJaNein
                    ergBoolean = (CType(Daten, Boolean) = False)

                Case dbFeldTyp.typGuid
                    ' A GUID is never empty here, Guid.Empty included.
                    ergBoolean = False

                Case Else
                    ' also dbFeldTyp.typText, dbFeldTyp.typMemo
                    'nur auf "" prüfen
                    ergBoolean = (CType(Daten, String).Trim() = "")

            End Select

        Catch ex As Exception
        End Try

ende:
        isNull = ergBoolean

    End Function

    ''' <summary>
    ''' liefert das Datenobjekt als String
    ''' </summary>
    ''' <param name="Daten">das übergebene Objekt</param>
    ''' <param name="Datentyp">der Datentyp der vorliegenden Daten</param>
    ''' <returns>ein String</returns>
    ''' <remarks>hideLeereDaten = False
    ''' wenn die Daten einem leeren Wert entsprechen, wird der leere Wert wie unten definiert verwendet.
    ''' ansonsten wird ein leerer String geliefert
    ''' Ist "hideLeereDaten" = True, wird generell ein leerer String geliefert
    ''' 
    ''' typText
    ''' typMemo
    ''' wie Daten.ToString
    ''' 
    ''' typDatum
    ''' typUhrzeit
    ''' typDatumUhrzeit
    ''' gemäß Systemeinstellung
    ''' 
    ''' 
    ''' typJaNein
    ''' "ja"
    ''' "nein"
    ''' </remarks>
    Public Function dataToString(Daten As Object, Datentyp As dbFeldTyp, Optional hideLeereDaten As Boolean = True,
                                 Optional jahreAnzeigen As Boolean = False) As String

        dataToString = ""

        Try

            ' With the default hideLeereDaten = True, every value that isNull calls empty prints
            ' as "". That covers 0, False (so "nein" never shows), 1 January 1900, and midnight
            ' for typUhrzeit.
            If hideLeereDaten = True Then
                If isNull(Daten, Datentyp) Then
                    GoTo ende
                End If
            End If

            Select Case Datentyp

                Case dbFeldTyp.typGanzeZahl
                    dataToString = nzInt(Daten).ToString("G")

                Case dbFeldTyp.typLong
                    dataToString = (nzLng(Daten)).ToString("G")

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    Dim d As Double = nzDbl(Daten)
                    If Datentyp = dbFeldTyp.typWährung Then
                        ' Always two decimals, with separators from the current culture: 1234.5
                        ' becomes "1.234,50" under German settings.
                        dataToString = d.ToString("#,0.00")
                    Else
                        dataToString = d.ToString("G")
                    End If

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    If Daten Is Nothing Then
                        GoTo ende
                    End If
                    ' The format comes from getAnzeigeFormat. typDatumUhrzeit uses dd.MM.yyyy
                    ' HH:mm, so seconds are dropped.
                    dataToString = CType(Daten, Date).ToString(getAnzeigeFormat(Datentyp))
                    If jahreAnzeigen Then
                        Dim alter As Integer = ModulDateTime.alterBestimmen(CType(Daten, Date))
                        Dim jahre As String
                        ' Only exactly 1 takes the singular; 0 gives "0 Jahre".
                        If alter = 1 Then
                            jahre = "Jahr"
                        Else
                            jahre = "Jahre"
                        End If
                        dataToString = dataToString & " (" & alter & " " & jahre & ")"
                    End If

                Case dbFeldTyp.typJaNein
                    Dim b As Boolean
                    If Daten Is Nothing Then
                        b = False
                    Else
                        b = CType(Daten, Boolean)
                    End If
                    If b Then
                        dataToString = "ja"
                    Else
                        dataToString = "nein"
                    End If

                Case dbFeldTyp.typGuid
                    If Daten Is Nothing Then
                        GoTo ende
                    End If
                    dataToString = CType(Daten, Guid).ToString

                ' typUnbekannt is handled here as well.
                Case Else
                    ' also dbFeldTyp.typText, dbFeldTyp.typMemo
                    If Daten Is Nothing Then
                        GoTo ende
                    End If
                    dataToString = CType(Daten, String)

            End Select

        Catch ex As Exception
            ' Any conversion error falls back to the plain String conversion of the value, or to
            ' "" if the value has none.
            Try
                dataToString = CType(Daten, String)
            Catch
                dataToString = ""
            End Try
        End Try

ende:
    End Function

    ''' <summary>
    ''' wandelt einen String in den angegebenen Datentyp
    ''' als Objekt um
    ''' </summary>
    ''' <param name="Daten">der konvertierend String</param>
    ''' <param name="Datentyp">der Datentyp für das Ausgabeobjekt</param>
    ''' <param name="erg">das konvertierte Objekt</param>
    ''' <returns>ja/nein bei Erfolg</returns>
    ''' <remarks>typText
    ''' typMemo
    ''' wie String
    ''' 
    ''' typJaNein
    ''' "" => False
    ''' "nein" => False
    ''' "ja" => True
    ''' 
    ''' typDatum
    ''' typUhrzeit
    ''' typDatumUhrzeit
    ''' gemäß Systemeinstellung
    ''' 
    ''' </remarks>
    Public Function stringToData(Daten As String, Datentyp As dbFeldTyp, ByRef erg As Object) As Boolean
        Dim ergBoolean As Boolean = False
        Try
            ' erg is cleared first, so a failed conversion leaves it as Nothing rather than the
            ' caller's previous value.
            erg = Nothing

            ' Under VB string comparison a Nothing argument also equals "", so it takes this path
            ' too.
            If Daten = "" Then
                erg = initData(Datentyp)
                ergBoolean = True
                GoTo ende
            End If

            Select Case Datentyp

                Case dbFeldTyp.typGanzeZahl
                    ' CInt accepts fractional text and rounds half to even, so 2.5 gives 2 and 3.5
                    ' gives 4. It reads the number in the current culture's format.
                    erg = CInt(Daten)

                Case dbFeldTyp.typLong
                    erg = nzLng(Daten)

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    erg = CDbl(Daten)

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ' Parsed according to the current culture.
                    erg = CDate(Daten)

                Case dbFeldTyp.typJaNein

                    'Text auf Boolean konvertieren
                    Select Case Daten
                        Case "", "nein"
                            erg = False
                        Case "ja"
                            erg = True
                        Case Else
                            erg = CBool(Daten)
                    End Select

                Case dbFeldTyp.typGuid
                    erg = New Guid(Daten)

                Case Else
                    erg = Daten

            End Select

            ' This is reached only if no conversion threw; any exception returns False.
            ergBoolean = True

        Catch ex As Exception
        End Try

ende:
        stringToData = ergBoolean

    End Function

    ''' <summary>
    ''' konvertiert ein Object in den angegebenen zielDatentyp
    ''' </summary>
    ''' <param name="obj">das Object</param>
    ''' <param name="zielDatentyp">der Zieldatentyp</param>
    ''' <param name="erg">das konvertierte Objekt</param>
    ''' <returns>True wenn es funktioniert hat</returns>
    ''' <remarks></remarks>
    Public Function konvertData(obj As Object, zielDatentyp As dbFeldTyp, ByRef erg As Object) As Boolean
        Dim ergBoolean As Boolean = False
        Try
            erg = Nothing

            ' Emptiness is judged on the nzStr text of obj, not on obj itself.
            Dim nz As String = nzStr(obj)

            If nz = "" Then
                erg = initData(zielDatentyp)
                ergBoolean = True
                GoTo ende
            End If

            Select Case zielDatentyp

                Case dbFeldTyp.typGanzeZahl
                    erg = CInt(obj)

                Case dbFeldTyp.typLong
                    erg = CLng(obj)

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    erg = CDbl(obj)

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    erg = CDate(obj)

                Case dbFeldTyp.typJaNein
                    ' Only String input gets the ja/nein handling. Other values go through CBool,
                    ' where a numeric 0 is False.
                    If obj.GetType Is GetType(String) Then
                        'Text auf Boolean konvertieren
                        If Not stringToData(nz, dbFeldTyp.typJaNein, erg) Then
                            ' stringToData failed, so erg stays Nothing and False is returned.
                            GoTo ende
                        End If
                    Else
                        erg = CBool(obj)
                    End If

                Case dbFeldTyp.typGuid
                    If TypeOf obj Is Guid Then
                        erg = obj
                    Else
                        erg = New Guid(nz)
                    End If

                Case Else
                    ' Text types receive the nzStr text, not the original object.
                    erg = nz

            End Select

            ergBoolean = True

        Catch ex As Exception
        End Try

ende:
        konvertData = ergBoolean

    End Function

    ''' <summary>
    ''' liefert den Datentyp als Typnamen
    ''' </summary>
    ''' <param name="Datentyp">der angegebene Datentyp</param>
    ''' <returns>der String Typname</returns>
    Public Function getTypName(Datentyp As dbFeldTyp) As String

        getTypName = ""

        Try

            ' These names must match getTypFromName exactly, since it maps them back. Renaming one
            ' here breaks that round trip.
            Select Case Datentyp
                Case dbFeldTyp.typText
                    getTypName = "Text"
                Case dbFeldTyp.typGanzeZahl
                    getTypName = "Ganze Zahl"
                Case dbFeldTyp.typLong
                    getTypName = "Long"
                Case dbFeldTyp.typDezimalzahl
                    getTypName = "Dezimalzahl"
                Case dbFeldTyp.typWährung
                    getTypName = "Währung"
                Case dbFeldTyp.typDatum
                    getTypName = "Datum"
                Case dbFeldTyp.typUhrzeit
                    getTypName = "Uhrzeit"
                Case dbFeldTyp.typDatumUhrzeit
                    getTypName = "Datum/Uhrzeit"
                Case dbFeldTyp.typJaNein
                    getTypName = "Ja/Nein"
                Case dbFeldTyp.typMemo
                    getTypName = "Notizen"
                Case dbFeldTyp.typGuid
                    getTypName = "GUID"
                Case Else
                    getTypName = "<ungültiger Datentyp>"
            End Select


        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function

    ''' <summary>
    ''' liefert die dbFeldTyp
    ''' </summary>
    ''' <param name="typName">der angegebene Name des Typs</param>
    ''' <returns>die dbFeldTyp</returns>
    Public Function getTypFromName(typName As String) As dbFeldTyp

        getTypFromName = dbFeldTyp.typUnbekannt

        Try

            ' The match is case-insensitive; unknown names give typUnbekannt.
            Select Case typName
                Case "Text"
                    getTypFromName = dbFeldTyp.typText
                Case "Ganze Zahl"
                    getTypFromName = dbFeldTyp.typGanzeZahl
                Case "Long"
                    getTypFromName = dbFeldTyp.typLong
                Case "Dezimalzahl"
                    getTypFromName = dbFeldTyp.typDezimalzahl
                Case "Währung"
                    getTypFromName = dbFeldTyp.typWährung
                Case "Datum"
                    getTypFromName = dbFeldTyp.typDatum
                Case "Uhrzeit"
                    getTypFromName = dbFeldTyp.typUhrzeit
                Case "Datum/Uhrzeit"
                    getTypFromName = dbFeldTyp.typDatumUhrzeit
                Case "Ja/Nein"
                    getTypFromName = dbFeldTyp.typJaNein
                Case "Notizen"
                    getTypFromName = dbFeldTyp.typMemo
                Case "GUID"
                    getTypFromName = dbFeldTyp.typGuid
                Case Else
                    getTypFromName = dbFeldTyp.typUnbekannt
            End Select


        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function

    ''' <summary>
    ''' vergleicht ein Object als gegebenen Datentyp
    ''' d.h. Vergleich der Werte
    ''' </summary>
    ''' <param name="obj1">das erste Object</param>
    ''' <param name="obj2">das zweite Object</param>
    ''' <param name="datentyp">der gegebenen Datentyp</param>
    ''' <returns>-1 wenn obj1 &lt; obj2 ; 0 wenn obj1 = obj2 ; 1 wenn obj1 &gt; obj2</returns>
    Public Function compare(obj1 As Object, obj2 As Object, datentyp As dbFeldTyp) As Integer
        Dim ergInteger As Integer = 0
        Try

            ' The result is negative, zero or positive. Text comparisons may return values other
            ' than -1 and 1, so callers should test the sign.
            Select Case datentyp

                Case dbFeldTyp.typGanzeZahl
                    ergInteger = nzInt(obj1).CompareTo(nzInt(obj2))

                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    ergInteger = nzDbl(obj1).CompareTo(nzDbl(obj2))

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ergInteger = DateTime.Compare(CDate(obj1), CDate(obj2))

                Case dbFeldTyp.typJaNein
                    ' False sorts before True.
                    ergInteger = (CBool(obj1)).CompareTo(CBool(obj2))

                Case dbFeldTyp.typText, dbFeldTyp.typMemo
                    ' String.CompareTo is culture-sensitive.
                    ergInteger = nzStr(obj1).CompareTo(nzStr(obj2))

                Case dbFeldTyp.typLong
                    ergInteger = nzLng(obj1).CompareTo(nzLng(obj2))

                ' typGuid and typUnbekannt land here and are compared as nzStr text.
                Case Else
                    'typGuid kann nicht verarbeitet werden
                    ergInteger = nzStr(obj1).CompareTo(nzStr(obj2))

            End Select


        Catch ex As Exception
            ' After an error both values are reported as equal (0).
            showError(ex, 0, "")
        End Try


        compare = ergInteger

    End Function

    ''' <summary>
    ''' liefert das Datenobjekt als neutralen String
    ''' 
    ''' typDezimalzahl
    ''' wird im allgemeinen Format "G" geliefert
    ''' 
    ''' typDatum
    ''' typUhrzeit
    ''' typDatumUhrzeit
    ''' 
    ''' Datum, Uhrzeit, DatumUhrzeit:
    ''' Year = 0 => kurze Uhrzeit
    ''' Uhrzeit = 00:00:00 => nur Datum
    ''' </summary>
    ''' <param name="daten">das übergebene Objekt</param>
    ''' <param name="datentyp">der Datentyp der vorliegenden Daten</param>
    ''' <returns>der String</returns>
    Public Function dataToStringNeutral(daten As Object, datentyp As dbFeldTyp) As String
        Dim ergString As String = ""
        Try
            If daten Is Nothing Then GoTo ende

            Select Case datentyp

                Case dbFeldTyp.typGanzeZahl
                    Dim i As Integer = CType(daten, Integer)
                    ergString = i.ToString("G")

                Case dbFeldTyp.typLong
                    Dim i As Int64 = CType(daten, Int64)
                    ergString = i.ToString("G")

                Case dbFeldTyp.typDezimalzahl
                    Dim x As Double = CType(daten, Double)
                    ergString = x.ToString("G")

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    Dim d As DateTime = CDate(daten)
                    If d.Year = 0 Then
                        ergString = d.ToShortTimeString
                    Else
                        ' A value whose time of day is exactly 00:00:00 is written as a date
                        ' only.
                        If d.TimeOfDay.Ticks = 0 Then
                            ergString = d.ToString("dd.MM.yyyy")
                        Else
                            ergString = d.ToString("dd.MM.yyyy HH:mm:ss")
                        End If
                    End If

                Case dbFeldTyp.typJaNein
                    ' "1" and "0" are exactly what stringToDataNeutral reads back.
                    If CBool(daten) = True Then
                        ergString = "1"
                    Else
                        ergString = "0"
                    End If

                Case dbFeldTyp.typGuid
                    ergString = CType(daten, System.Guid).ToString

                ' typWährung is written with CStr, not with "G". stringToDataNeutral hands it back
                ' as the same text, not as a Double.
                Case Else
                    ' also dbFeldTyp.typText, dbFeldTyp.typMemo, dbFeldTyp.typWährung

                    ergString = CStr(daten)

            End Select

        Catch ex As Exception
            ' On error the value is written with plain CStr.
            ergString = CStr(daten)
        End Try

ende:
        Return ergString

    End Function

    ''' <summary>
    ''' wandelt einen Daten-String in das angegebenen Objekt
    ''' 
    ''' typText
    ''' typMemo
    ''' typWährung
    ''' als Ausgangsstring
    ''' 
    ''' typGanzeZahl
    ''' "" =>  0
    ''' 
    ''' typJaNein
    ''' "0" => False,
    ''' "1" => True
    ''' "" => False
    ''' 
    ''' typDatum
    ''' typUhrzeit
    ''' typDatumUhrzeit
    ''' gemäß Systemeinstellung
    ''' </summary>
    ''' <param name="daten">der konvertierend String</param>
    ''' <param name="datentyp">der Datentyp für das Ausgabeobjekt</param>
    ''' <param name="erg">das konvertierte Objekt</param>
    ''' <returns>ja/nein bei Erfolg</returns>
    Public Function stringToDataNeutral(daten As String, datentyp As dbFeldTyp, ByRef erg As Object) As Boolean
        Dim ergBoolean As Boolean = False
        Try
            erg = Nothing
            ' Unlike stringToData there is no shared empty-string shortcut; each type handles ""
            ' itself.
            Select Case datentyp

                Case dbFeldTyp.typGanzeZahl
                    If daten = "" Then
                        erg = 0
                    Else
                        erg = CInt(daten)
                    End If

                Case dbFeldTyp.typLong
                    If daten = "" Then
                        ' This is a boxed Integer 0, not an Int64, the same as initData gives.
                        erg = 0
                    Else
                        erg = CLng(daten)
                    End If

                Case dbFeldTyp.typDezimalzahl
                    If daten = "" Then
                        erg = 0.0
                    Else
                        erg = CDbl(daten)
                    End If

                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ' Empty text leaves erg as Nothing for the date types.
                    If daten <> "" Then
                        erg = CDate(daten)
                    End If

                Case dbFeldTyp.typJaNein
                    Select Case daten
                        ' The match is case-insensitive. "ja" and "nein" are accepted too, so
                        ' display text also reads back.
                        Case "", "0", "nein"
                            erg = False
                        Case "1", "ja"
                            erg = True
                        Case Else
                            erg = CBool(daten)
                    End Select

                Case dbFeldTyp.typGuid
                    If daten <> "" Then
                        erg = New Guid(daten)
                    End If

                Case Else
                    erg = daten

            End Select

            ' Any conversion exception returns False with erg still Nothing.
            ergBoolean = True

        Catch ex As Exception
        End Try

        Return ergBoolean
    End Function

    ''' <summary>
    ''' liefert das Format zur Anzeige
    ''' </summary>
    ''' <param name="datentyp"></param>
    ''' <returns>die Formatangabe</returns>
    Public Function getAnzeigeFormat(datentyp As dbFeldTyp) As String
        Dim ergString As String = ""
        Try


            Select Case datentyp

                Case dbFeldTyp.typDatum
                    ergString = "dd.MM.yyyy"

                Case dbFeldTyp.typDatumUhrzeit
                    ergString = "dd.MM.yyyy HH:mm"

                Case dbFeldTyp.typUhrzeit
                    ergString = "HH:mm"

                ' Other types get "". dataToString only asks for the date types.
                Case Else
                    'kein Formatstring

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergString
    End Function

End Module
