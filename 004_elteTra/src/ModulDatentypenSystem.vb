' Tests, defaults, parses and formats values of basic .NET types, mostly by switching on the full
' name of the runtime or requested type, such as "System.Int32". isNullObj, isNullSql and
' initNullObj decide what counts as empty for each type. The X and nz helpers turn strings or
' objects into typed values with fixed fallbacks. dataToStringNeutralSystem and
' stringToDataNeutralSystem form a round trip through the formats dd.MM.yyyy[ HH:mm:ss] and
' "1"/"0". Most methods report exceptions through showError and return their preset default, while
' isNullSql and stringToDataNeutralSystem drop exceptions silently. Option Compare Text makes the
' string comparisons here case-insensitive.
Option Compare Text

Public Module ModulDatentypenSystem

    ''' <summary>
    ''' liefert bei NULL und Nullwerten von Datentpyen TRUE
    ''' </summary>
    ''' <param name="obj">Wert</param>
    ''' <returns>TRUE bei NULL oder Nullwert</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function isNullObj(obj As Object) As Boolean
        isNullObj = False
        Try
            If obj Is Nothing Then
                isNullObj = True
                Exit Function
            End If
            ' Enums are checked before the type-name switch, because an enum's type name would
            ' otherwise fall into Case Else and raise the message box.
            If obj.GetType.IsEnum Then
                isNullObj = (CInt(obj) = 0)
                Exit Function
            End If

            ' Boolean never counts as null here. A DateTime counts as null only at Ticks 0, which
            ' is Date.MinValue.
            Select Case obj.GetType.ToString
                Case "System.Boolean"
                    isNullObj = False
                Case "System.UInt16", "System.UInt32", "System.Int16", "System.Int32"
                    isNullObj = (CInt(obj) = 0)
                Case "System.Int64"
                    isNullObj = (CLng(obj) = 0)
                Case "System.Double"
                    isNullObj = (CDbl(obj) = 0)
                Case "System.DateTime"
                    isNullObj = (CDate(obj).Ticks = 0)
                Case "System.String"
                    isNullObj = (CStr(obj) = "")
                ' Any type not listed, such as Decimal or Single, shows the message box and leaves
                ' the result False.
                Case Else
                    Call aBMsgBox("Ungültiger Datentyp", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            End Select
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' liefert bei NULL und Nullwerten von Datentpyen TRUE (Strings auch nach Trim)
    ''' </summary>
    ''' <param name="Daten">Wert</param>
    ''' <returns>TRUE bei NULL oder Nullwert</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function isNullSql(ByVal Daten As Object) As Boolean
        isNullSql = False
        Try
            If Daten Is Nothing Then
                isNullSql = True
                Exit Function
            End If

            ' These rules differ from isNullObj. A DateTime never counts as null, False counts as
            ' null, and any unlisted type is converted with CStr and trimmed. So an Int64 of 0
            ' gives "0" and is not null, and "   " is null.
            Select Case Daten.GetType.ToString
                Case "System.UInt16", "System.UInt32", "System.Int16", "System.Int32"
                    isNullSql = (CInt(Daten) = 0)
                Case "System.Double"
                    isNullSql = (CDbl(Daten) = 0)
                Case "System.DateTime"
                    Exit Function
                Case "System.Boolean"
                    isNullSql = (Not CBool(Daten))
                Case Else
                    ' An exception from CStr is swallowed here, and the result stays False.
                    isNullSql = (CStr(Daten).Trim = "")
            End Select
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' liefert zu einem Typ den entsprechenden Nullwert
    ''' </summary>
    ''' <param name="typ">Typ-Wert</param>
    ''' <returns>Nullwert des Datentyps</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function initNullObj(typ As Type) As Object
        initNullObj = Nothing
        Try
            ' The switch uses the requested type. All four small integer types come back as a
            ' boxed Integer, not as the requested type. DateTime and any unlisted type give
            ' Nothing.
            Select Case typ.ToString
                Case "System.Boolean"
                    initNullObj = False
                Case "System.UInt16", "System.UInt32", "System.Int16", "System.Int32"
                    initNullObj = CInt(0)
                Case "System.Int64"
                    initNullObj = CLng(0)
                Case "System.Double"
                    initNullObj = CDbl(0)
                Case "System.DateTime"
                    initNullObj = Nothing
                Case "System.String"
                    initNullObj = ""
            End Select
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Übergibt bei NULL einen Int-Zahl ansosnten mit CInt umgewandelt
    ''' </summary>
    ''' <param name="zeichen">Wert</param>
    ''' <returns>Integer-Wert</returns>
    ''' <remarks>1000|20|25|020303</remarks>
    Public Function CIntX(ByVal zeichen As String) As Integer
        CIntX = 0
        Try
            ' A Nothing string also passes this test, because VB string equality treats Nothing as
            ' "". In that case the result is 0 with no error report. Text that CInt cannot read is
            ' reported and also gives 0.
            If zeichen = "" Then
                Exit Function
            End If
            CIntX = CInt(zeichen)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Übergibt bei NULL einen Long-Zahl ansosnten mit CLng umgewandelt
    ''' </summary>
    ''' <param name="zeichen">Wert</param>
    ''' <returns>Long-Wert</returns>
    ''' <remarks>1000|20|25|020303</remarks>
    Public Function CLngX(ByVal zeichen As String) As Long
        CLngX = 0
        Try
            ' Same handling as CIntX, but with Long range.
            If zeichen = "" Then
                Exit Function
            End If
            CLngX = CLng(zeichen)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Übergibt NULL bei ungültigem Double-Wert ansosnten mit CDbl umgewandelt
    ''' </summary>
    ''' <param name="zeichen">Wert</param>
    ''' <returns>Double-Wert</returns>
    ''' <remarks>1000|20|25|020303</remarks>
    Public Function CDblX(ByVal zeichen As String) As Double
        CDblX = 0
        Try
            ' With the IsNumeric guard, non-numeric text gives 0 silently and does not go through
            ' showError.
            If Not IsNumeric(zeichen) Then
                Exit Function
            End If
            CDblX = CDbl(zeichen)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Übergibt NULL bei ungültigem Datums-Wert ansosnten mit CDate umgewandelt
    ''' </summary>
    ''' <param name="datum">Wert</param>
    ''' <returns>DateTime-Wert</returns>
    ''' <remarks>1000|20|25|0202303</remarks>
    Public Function CDateX(ByVal datum As String) As DateTime?
        CDateX = Nothing
        Try
            ' Or does not short-circuit, so IsDate is called even for "". An unreadable value
            ' gives Nothing, not a default date, so callers must check HasValue.
            If datum = "" Or Not IsDate(datum) Then
                Exit Function
            End If
            CDateX = CDate(datum)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Übergibt bei NULL einen Boolean-Wert False ansosnten mit CBool umgewandelt
    ''' </summary>
    ''' <param name="zeichen">Wert</param>
    ''' <returns>Boolean-Wert</returns>
    ''' <remarks>1000|20|25|0202303</remarks>
    Public Function CBoolX(ByVal zeichen As String) As Boolean
        CBoolX = False
        Try
            ' Empty text gives False. Text that CBool cannot read is reported and also gives
            ' False.
            If zeichen = "" Then
                Exit Function
            End If
            CBoolX = CBool(zeichen)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' liefert einen bredingten ToString-Wert ohne Ländereinstellungen
    ''' </summary>
    ''' <param name="Daten">Wert</param>
    ''' <returns>String-Wert</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function dataToStringNeutralSystem(ByVal Daten As Object) As String
        dataToStringNeutralSystem = ""
        Try
            If Daten Is Nothing Then
                Exit Function
            End If

            ' The numeric cases format with "G" and no format provider. A Double therefore uses
            ' the current culture's decimal separator.
            Select Case Daten.GetType.ToString
                Case "System.UInt16", "System.UInt32", "System.Int16", "System.Int32"
                    Dim zahl As Integer = CInt(Daten)
                    dataToStringNeutralSystem = zahl.ToString("G")
                Case "System.Int64"
                    Dim zahl As Long = CLng(Daten)
                    dataToStringNeutralSystem = zahl.ToString("G")
                Case "System.Double"
                    Dim zahl As Double = CDbl(Daten)
                    dataToStringNeutralSystem = zahl.ToString("G")
                Case "System.DateTime"
                    Dim datum As DateTime = CDate(Daten)
                    If datum.Year = 0 Then
                        dataToStringNeutralSystem = datum.ToShortTimeString
                    ElseIf datum.TimeOfDay = TimeSpan.Zero Then
                        dataToStringNeutralSystem = datum.ToString("dd.MM.yyyy")
                    Else
                        dataToStringNeutralSystem = datum.ToString("dd.MM.yyyy HH:mm:ss")
                    End If
                Case "System.Boolean"
                    ' Booleans are written as "1"/"0", which stringToDataNeutralSystem maps back
                    ' to True/False.
                    If CBool(Daten) Then dataToStringNeutralSystem = "1" Else dataToStringNeutralSystem = "0"
                Case Else
                    dataToStringNeutralSystem = CStr(Daten)
            End Select
        Catch ex As Exception
            ' If a conversion fails, the fallback is the plain CStr text of the value.
            dataToStringNeutralSystem = CStr(Daten)
        End Try
    End Function
    ''' <summary>
    ''' liefert ein umgewandeltes Ergebnis von einem String in einen übergebenen Systemdatentyp ohne Ländereinstellungen
    ''' </summary>
    ''' <param name="Daten">Ausgangsdatentyp</param>
    ''' <param name="typ">gewünschter Typ</param>
    ''' <param name="erg">Ergebnis in einem Objekt</param>
    ''' <returns>True bei erfolgreicher Umwandlung</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function stringToDataNeutralSystem(ByVal Daten As String, ByVal typ As Type, ByRef erg As Object) As Boolean
        stringToDataNeutralSystem = False
        Try
            ' erg is cleared first. If a later conversion throws before assigning, erg stays
            ' Nothing and the function returns False.
            erg = Nothing
            ' Empty input counts as a successful conversion and leaves erg as Nothing.
            If Daten = "" Then
                stringToDataNeutralSystem = True
                Exit Function
            End If

            ' The switch uses the target type, not the string. All four small integer types
            ' produce an Integer.
            Select Case typ.ToString
                Case "System.UInt16", "System.UInt32", "System.Int16", "System.Int32"
                    erg = CInt(Daten)
                Case "System.Int64"
                    erg = CLng(Daten)
                Case "System.Double"
                    erg = CDbl(Daten)
                Case "System.DateTime"
                    Dim datum As DateTime
                    ' The exact formats are parsed with the invariant culture first. Only when
                    ' neither matches does CDate parse using the current culture's date rules.
                    If DateTime.TryParseExact(Daten, New String() {"dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy"}, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, datum) Then
                        erg = datum
                    Else
                        erg = CDate(Daten)
                    End If
                Case "System.Boolean"
                    ' Because of Option Compare Text, "JA" or "Nein" also match these cases.
                    Select Case Daten
                        Case "", "0", "nein"
                            erg = False
                        Case "1", "ja"
                            erg = True
                        Case Else
                            ' Other text, such as "True", goes through CBool. Text CBool cannot
                            ' read throws, and the function returns False.
                            erg = CBool(Daten)
                    End Select
                Case Else
                    erg = Daten
            End Select
            ' This is reached only when no conversion threw. For unlisted types, erg holds the
            ' original string.
            stringToDataNeutralSystem = True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' boolean-Vergleich
    ''' </summary>
    ''' <returns>True bei Gleichheit</returns>
    ''' <remarks>1000|20|25|030303</remarks>
    Public Function boolIsEqual(ByVal wert1 As Boolean, ByVal wert2 As Boolean) As Boolean
        boolIsEqual = False
        Try
            ' The result is True when both values are True or both are False. This is the same
            ' result as wert1 = wert2.
            boolIsEqual = (wert1 And wert2) Or ((Not wert1) And (Not wert2))
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' liefert TRUE falls die Ableitung des Types "ableitung" eine Ableitung aus Type "typ" entspricht (also z.B. der Fall aBAnsprechpartner und aBObjekt wäre)
    ''' und im basisTyp auch den Typen Boolean (also True bei aBAnsprechpartner bei aBObjekt)
    ''' </summary>
    ''' <param name="ableitung">Type der Ableitung z.B. aBAnsprechpartner</param>
    ''' <param name="basisTyp">Type des Vergleiches z.B aBObjekt</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks>1000</remarks>
    Public Function isAbleitung(ByVal ableitung As Type, ByVal basisTyp As Type) As Boolean
        isAbleitung = False
        Try
            ' The loop climbs the BaseType chain until Object, whose BaseType is Nothing, ends it.
            ' A type equal to basisTyp counts as derived. Interfaces are never found, because only
            ' base classes are walked. A Nothing ableitung gives False.
            Do While ableitung IsNot Nothing
                If ableitung Is basisTyp Then
                    isAbleitung = True
                    Exit Function
                End If

                ableitung = ableitung.BaseType
            Loop
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' NULL-Wert-Behandlung für die Typen (str/int/lng/bool/dbl/db)
    ''' </summary>
    ''' <param name="wert">Wert</param>
    ''' <returns></returns>
    ''' <remarks>1000|20|25|030304</remarks>
    Public Function nzStr(ByVal wert As Object) As String
        nzStr = ""
        Try
            ' Nothing gives "". Any other value goes through CStr, and a failure is reported and
            ' gives "".
            If wert Is Nothing Then
                Exit Function
            End If
            nzStr = CStr(wert)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    Public Function nzInt(ByVal wert As Object) As Integer
        nzInt = 0
        Try
            ' Nothing gives 0. CInt rounds fractional numbers to the nearest even integer, so 2.5
            ' gives 2 and 3.5 gives 4. formatUhrzeit passes the first character of a time string
            ' here, so a non-digit is reported and gives 0.
            If wert Is Nothing Then
                Exit Function
            End If
            nzInt = CInt(wert)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    Public Function nzLng(ByVal wert As Object) As Long
        nzLng = 0
        Try
            ' Nothing gives 0, and other values go through CLng with the same rounding as nzInt.
            If wert Is Nothing Then
                Exit Function
            End If
            nzLng = CLng(wert)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    Public Function nzBool(ByVal wert As Object) As Boolean
        nzBool = False
        Try
            ' Nothing gives False. CBool turns any non-zero number into True.
            If wert Is Nothing Then
                Exit Function
            End If
            nzBool = CBool(wert)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    Public Function nzDbl(ByVal wert As Object) As Double
        nzDbl = 0
        Try
            ' Nothing gives 0. Values CDbl cannot read are reported and give 0.
            If wert Is Nothing Then
                Exit Function
            End If
            nzDbl = CDbl(wert)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
    Public Function nzDb(ByVal wert As Object) As Object
        nzDb = Nothing
        Try
            ' Only DBNull is mapped to Nothing. Every other value, including Nothing, is returned
            ' as passed in.
            If IsDBNull(wert) Then
                Exit Function
            End If
            nzDb = wert
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function
End Module
