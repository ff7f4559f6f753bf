Option Compare Text

Imports System.Threading
Imports System.Globalization

''' <summary>
''' Builds SQL text for two dialects. sqlFormat True gives SQL Server syntax (CONVERT, 1/0, quoted
''' strings); False gives Access syntax (cdate, clng, true/false, #...#). Every function reports
''' exceptions through showError and then returns whatever was assigned so far, which starts as an
''' empty string.
''' </summary>
Public Module ModulSql

    Public Function appendBedingung(ByVal bed1 As String, ByVal bed2 As String, Optional ByVal verknüpfung As String = "AND") As String
        ' Funktionsergebnis: Zusammengesetzte Bedingung
        ' Argumente:
        ' - bed1 : erste Bedingung
        ' - bed2 : zweite Bedingung
        ' - verknüpfung: boolsche Verknüpfung: "AND" bzw. "OR"
        appendBedingung = ""
        Try


            ' Empty conditions are dropped instead of producing "()", and two empty conditions
            ' give "". The parentheses keep an OR inside one operand from binding to the outer
            ' connector. Example: "a=1", "b=2", "OR" gives "(a=1) OR (b=2)".
            If bed1 = "" Then
                ' ist die erste Bedingung leer, wird nur die zweite Bedingung verwendet
                appendBedingung = bed2
            ElseIf bed2 = "" Then
                ' die erste Bedingung ist hier auf jeden Fall nicht leer
                appendBedingung = bed1
            Else
                ' beide Bedingungen hinzufügen
                appendBedingung = "(" & bed1 & ") " & verknüpfung & " (" & bed2 & ")"
            End If

        Catch ex As Exception
            ' Fehlermeldung
            showError(ex, 0, "")
        End Try
    End Function

    ' Als Ersatz für getFeldSelektionTyp
    Public Function getFeldSelektion(ByVal feld As String, _
                                     ByVal datentypUser As dbFeldTyp, _
                                     ByVal wert As Object, _
                                     Optional ByVal sqlFormat As Boolean = False, _
                                     Optional ByVal datentypDb As dbFeldTyp = dbFeldTyp.typUnbekannt, _
                                     Optional ByVal prefix As String = "", _
                                     Optional ByVal suffix As String = "", _
                                     Optional ByVal nullPrüfung As Boolean = True) As String
        ' Funktionsergebnis: erzeugt aus Feld, Datentyp und Wert einen SQL-Selektionsausdruck
        ' Argumente:
        ' - Feld          : Name des selektierten Feldes (dbFeldTyp.typText)
        ' - datentypUser   : Datentyp des Feldes (in der Applikation gewünschter Datentyp)
        ' - wert          : Wert, auf den das Feld geprüft werden soll
        ' - sqlFormat     : true  => Wert im SQL-Format, false => DAO-Format
        ' - datentypDb: der tatsächliche (korrekte) dbFeldTyp (wenn der Feld-Datentyp von Access "falsch" ist
        '              also z.B. Zahl statt Datum, korrigiert das die Datentypisierung
        '              default: DatentypUser
        ' - nullPrüfung   : prüft bei einem leeren Wert (abhängig von dessen Typ) auf "is null"
        getFeldSelektion = ""
    Try


        ' Brackets are used only when neither prefix nor suffix is passed; passing just one leaves
        ' the other as given.
        If prefix = "" And suffix = "" Then getQuote(prefix, suffix)

        ' Without an explicit database type, the literal is formatted with the user type.
        If datentypDb = dbFeldTyp.typUnbekannt Then datentypDb = datentypUser

        If feld = "" Then
            ' für pFeld = "" wird ein leerer String zurückgegeben; dies erfordert evtl. eine weitere Auswertung in der aufrufenden Routine
            getFeldSelektion = ""
        ElseIf nullPrüfung AndAlso isNull(wert, datentypUser) Then
            getFeldSelektion = prefix & feld & suffix & " is null"
        Else
            ' Example: feld "Name", text type, wert "O'Brien" gives "[Name]='O''Brien'".
            getFeldSelektion = prefix & feld & suffix & "=" & objToSqlConst(wert, datentypDb, sqlFormat, "'")
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    ''' <summary>
    ''' Square brackets quote identifiers in both SQL Server and Access.
    ''' </summary>
    Public Sub getQuote(ByRef quotePrefix As String, ByRef quoteSuffix As String)
        quotePrefix = "["
        quoteSuffix = "]"
    End Sub

    ''' <summary>
    ''' Returns only the type name without length or precision; unlisted types give "".
    ''' </summary>
    Function getTypNameSQL(ByVal datentyp As dbFeldTyp) As String
        ' Funktionsergebnis: liefert zum Feld-Datentyp den entsprechenden SQL-Datentyp
        ' Argumente:
        ' - Datentyp : Datentyp-Konstante
        getTypNameSQL = ""

    Try


        Select Case datentyp
            Case dbFeldTyp.typText
                getTypNameSQL = "nvarchar"
            Case dbFeldTyp.typGanzeZahl
                getTypNameSQL = "int"
            Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                getTypNameSQL = "float"
            Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                getTypNameSQL = "datetime"
            Case dbFeldTyp.typJaNein
                getTypNameSQL = "bit"
            Case dbFeldTyp.typMemo
                getTypNameSQL = "nvarchar"
            Case Else
                getTypNameSQL = ""
        End Select

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    ' conversions berücksichtigen:
    ' DatentypMeta: text => DatentypUser: Datum
    Public Function typeKonvertCommand(ByVal feld As String, ByVal datentypUser As dbFeldTyp, ByVal datentypDb As dbFeldTyp,
                                       ByVal isSql As Boolean) As String
        ' Defaults to the unconverted field. A conversion is wrapped only when the column stores
        ' text but the application expects a date or a number.
        typeKonvertCommand = feld

    Try


        If datentypDb = dbFeldTyp.typText Then
            Select Case datentypUser
                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ' flagGermany is True, so text dates are parsed as dd.mm.yyyy (style 104) on
                    ' SQL Server.
                    typeKonvertCommand = sqlDateFormatEx(feld, isSql, True)
                Case dbFeldTyp.typGanzeZahl
                    typeKonvertCommand = sqlGanzeZahlFormat(feld, isSql)
                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    typeKonvertCommand = sqlDezimalFormat(feld, isSql)
            End Select
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    Public Function sqlGanzeZahlFormat(ByVal feld As String, Optional ByVal sqlFormat As Boolean = False) As String
        ' unbedingt CINT verwenden,
        ' da das US-Datum als Fließkommazahl erkannt wird!
        sqlGanzeZahlFormat = ""
    Try


        If sqlFormat Then
            ' The Access branch uses clng (Long) while SQL Server converts to INT.
            sqlGanzeZahlFormat = "CONVERT(INT, " & feld & ")"
        Else
            ' Deutsche Übersetzung
            sqlGanzeZahlFormat = "clng(" & feld & ")"
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    ' Auf das Tausendertrennzeichen müssen wir unabhängig von der UserOption achten, weil sonst
    ' durch ein Tausendertrennzeichen CONVERT zw. "," und "'" verwechselt wird.
    Public Function sqlDezimalFormat(ByVal feld As String, Optional ByVal sqlFormat As Boolean = False) As String
Dim format As NumberFormatInfo
Dim tausenderTrennzeichen As String
Dim dezimalZeichen As String
Dim feldneu as String

        sqlDezimalFormat = ""

    Try


        If sqlFormat Then
            ' The separators come from the calling thread's culture, so the same call can generate
            ' different SQL on different threads.
            format = Thread.CurrentThread.CurrentCulture.NumberFormat
            tausenderTrennzeichen = format.CurrencyGroupSeparator
            ' An apostrophe separator is doubled so it does not end the '...' literal inside
            ' REPLACE.
            If tausenderTrennzeichen = "'" Then tausenderTrennzeichen = "''"
            dezimalZeichen = format.CurrencyDecimalSeparator

            feldneu = "REPLACE(" & feld & ",'" & tausenderTrennzeichen & "','')"
            ' Only a comma is rewritten to a point. Example for group "." and decimal ",":
            ' CONVERT(float, REPLACE(REPLACE(f,'.',''),',','.')).
            If dezimalZeichen = "," Then
                feldneu = "REPLACE(" & feldneu & ",',','.')"
            End If

            ' Float und nicht Decimal(*,*), da bei DbExpressen sonst Komma-Probleme
            'auftreten
            sqlDezimalFormat = "CONVERT(float, " & feldneu & ")"
        Else
            ' Deutsche Übersetzung
            sqlDezimalFormat = "cdbl(" & feld & ")"
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    Public Function sqlDateFormatEx(ByVal feld As String, Optional ByVal sqlFormat As Boolean = False,
                                    Optional ByVal flagGermany As Boolean = False) As String
        ' wandelt einen Datumswert in das ANSI-Datums-/Zeit-Format um
        ' derzeit werden die folgenden Formate unterstützt:
        '   Deutschland:  'tt.mm.jjjj h:m:s'       (flagGermany = True)
        '   USA:          'mm/tt/jjjj h:m:s'       (flagGermany = False)
        sqlDateFormatEx = ""
    Try

    Dim convErrCode As Integer
    Dim convErrPart As String

    ' 104 and 101 are SQL Server CONVERT style numbers.
    If sqlFormat Then
        If flagGermany Then
            ' tt.mm.jjjj
            convErrCode = 104
        Else
            ' mm/tt/jjjj
            convErrCode = 101
        End If
        ' feld appears up to three times in the result, so it must be a column or an expression
        ' without side effects.
        convErrPart = "CONVERT(DATETIME, " & feld & ", " & convErrCode & ")"
        ' CASE untersucht ausschließlich das auf WHEN folgende Statement; es darf kein Fehler auftreten
        ' (hier Umwandlung in DateTime)
        ' Die isdate-Abfrage verhindert eine Fehlermeldung, wenn der Benutzer Quatsch eingibt
        ' Leider ist dann auch alles ungültige Null
        sqlDateFormatEx = "(CASE WHEN " & feld & " is NULL or isDate(" & feld & ")=0 THEN null ELSE " & convErrPart & " END)"
    Else
        ' The Access branch passes no format to cdate; iif returns null for null or unparsable
        ' text.
        convErrPart = "cdate(" & feld & ")"
        sqlDateFormatEx = "iif(" & feld & " is null or not isDate(" & feld & "), null, " & convErrPart & ")"
    End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    ''' <summary>
    ''' Chooses the literal by the runtime type name; enums are written as their integer value.
    ''' Types not listed (e.g. Decimal, Single, Byte) show a message and return "".
    ''' </summary>
    Public Function objToSqlConst(ByVal obj As Object, _
                                  ByVal sqlFormat As Boolean, _
                                  Optional ByVal strChar As String = "'") As String
        ' für objValue kann ein beliebiges Objekt übergeben werden, das einen Programmwert enthält
        ' deren ToString-Methode einen vernünftigen Wert liefert
        ' hier konzentrierte Typ-Prüfung
        ' Funktionswert: Der Objektwert in einem String-Ausdruck,
        '                wobei das Format durch die Daten-Provider-Settings festgelegt wird
        Dim str As String
        Dim datumZeit As DateTime

        objToSqlConst = ""

    Try


        If obj Is Nothing Then
            objToSqlConst = "null"
        ElseIf obj.GetType().IsEnum() Then
            ' Errormeldung "Option strict on"
            objToSqlConst = CStr(CInt(obj))
        Else
            ' Objekt-Typ ermitteln
            Select Case obj.GetType.ToString
                Case "System.Boolean"
                    objToSqlConst = sqlBoolKonst(CBool(obj), sqlFormat)
                Case "System.Int16", "System.Int32"
                    objToSqlConst = CStr(CInt(obj))
                Case "System.Int64"
                    objToSqlConst = CStr(CLng(obj))
                Case "System.Double"           ' Double (Dezimalzahl)
                    ' eine Dezimalzahl muss immer über den Punkt formatiert werden,
                    ' da SQL Server das Komma nicht versteht - unabhängig vom eingestellten Datenformat
                    objToSqlConst = CStr(CDbl(obj))
                    ' CStr writes a Double in the current culture and without group separators, so
                    ' replacing the comma yields a point decimal. Example: 1234.5 under a comma
                    ' culture gives "1234,5", then "1234.5".
                    objToSqlConst = objToSqlConst.Replace(",", ".")
                Case "System.DateTime"          ' Date  (Datum/Zeit) konstante
                    datumZeit = CDate(obj)
                    ' Zero ticks is the default Date value, which is written as null.
                    If datumZeit.Ticks = 0 Then
                        objToSqlConst = "null"
                    Else
                        objToSqlConst = sqlDateTime(datumZeit, sqlFormat)
                    End If
                Case "System.String"        ' String-Konstante
                    str = CStr(obj)
                    ' einfache Hochkommata verdoppeln
                    str = str.Replace("'", "''")
                    ' SQL Server treats a backslash before a line break inside a string literal as
                    ' a line continuation. Emitting the backslash as Char(92) keeps both
                    ' characters.
                    If sqlFormat Then str = str.Replace("\" & vbCrLf, "' + Char(92) + '" & vbCrLf)
                    objToSqlConst = strChar & str & strChar
                Case Else
                    ' unsinnige Eingabe - MessageBox
                    aBMsgBox("Ungültiger Datentyp", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            End Select
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    ' analog zu objectToSqlConst
    Public Function objToSqlConst(ByVal obj As Object, ByVal typ As dbFeldTyp, ByVal sqlFormat As Boolean,
                                  Optional ByVal strChar As String = "'") As String
        ' für objValue kann ein beliebiges Objekt übergeben werden, das einen Programmwert enthält
        ' deren ToString-Methode einen vernünftigen Wert liefert
        ' hier konzentrierte Typ-Prüfung
        ' Funktionswert: Der Objektwert in einem String-Ausdruck,
        '                wobei das Format durch die Daten-Provider-Settings festgelegt wird
        objToSqlConst = ""
    Try


        ' Unlike the overload above, the type comes from the caller. A value that CBool, CInt,
        ' CDbl or CDate cannot convert raises an exception and the result stays "".
        If obj Is Nothing Then
            objToSqlConst = "null"
        Else
            ' Objekt-Typ ermitteln
            Select Case typ
                Case dbFeldTyp.typJaNein
                    objToSqlConst = sqlBoolKonst(CBool(obj), sqlFormat)
                Case dbFeldTyp.typGanzeZahl
                    ' CInt rounds to the nearest even value (2.5 gives 2) and overflows outside
                    ' the Int32 range.
                    objToSqlConst = CStr(CInt(obj))
                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    ' eine Dezimalzahl muss immer über den Punkt formatiert werden,
                    ' da SQL Server das Komma nicht versteht - unabhängig vom eingestellten Datenformat
                    objToSqlConst = CStr(CDbl(obj))
                    objToSqlConst = objToSqlConst.Replace(",", ".")
                Case dbFeldTyp.typDatum
                    ' typDatum writes only the date part and typUhrzeit only the time part.
                    objToSqlConst = sqlDateKonst(CDate(obj), sqlFormat)
                Case dbFeldTyp.typUhrzeit
                    objToSqlConst = sqlTimeKonst(CDate(obj), sqlFormat)
                Case dbFeldTyp.typDatumUhrzeit
                    objToSqlConst = sqlDateTime(CDate(obj), sqlFormat)
                Case dbFeldTyp.typText, dbFeldTyp.typMemo
                    objToSqlConst = sqlStringKonstEx(CStr(obj), strChar, False)
                Case dbFeldTyp.typGuid
                    ' The cast requires obj to hold a Guid; a string containing a GUID fails here.
                    objToSqlConst = sqlStringKonstEx(CType(obj, Guid).ToString, strChar, False)
                Case Else
                    ' unsinnige Eingabe - MessageBox
                    aBMsgBox("Ungültiger Datentyp", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            End Select
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    ''' <summary>
    ''' Always produces SQL Server literals. Nothing or an empty collection gives "", and Nothing
    ''' elements become null. Example: {"a","b"} with "," gives "'a','b'".
    ''' </summary>
    Public Function collectionToListeSQL(ByVal col As Collection, Optional ByVal trennzeichen As String = ";",
                                         Optional ByVal datentyp As dbFeldTyp = dbFeldTyp.typText) As String
        ' Funktionsergebnis: übergibt die Elemente einer Dynaset-Collection in eine SQL-Liste
Dim element As String

        collectionToListeSQL = ""

    Try


        If col Is Nothing Then Exit Function

        For Each objectValue As Object In col
            element = objToSqlConst(objectValue, datentyp, True, "'")
            If collectionToListeSQL <> "" Then collectionToListeSQL = collectionToListeSQL & trennzeichen
            collectionToListeSQL = collectionToListeSQL & element
        Next objectValue

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    Public Function sqlStringKonstEx(ByVal str As String, _
                                     Optional ByVal strChar As String = "'", _
                                     Optional ByVal leerAsNull As Boolean = False) As String
        ' analog sqlStringKonst; sqlStringKonst umfasst str mit !'! anstatt strChar,
        ' was in fremdsprachiger SQL-Syntax zu Problemen führen kann
        ' Achtung: strChar darf nicht " sein!
        sqlStringKonstEx = ""
    Try


        ' An empty string becomes null only when leerAsNull is set; otherwise it is written as an
        ' empty literal.
        If str = "" And leerAsNull Then
            sqlStringKonstEx = "null"
        Else
            ' Example: "it's" with "'" gives 'it''s'.
            sqlStringKonstEx = strChar & str.Replace(strChar, strChar & strChar) & strChar
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    Public Function sqlBoolKonst(ByVal bool As Boolean, Optional ByVal sqlFormat As Boolean = False) As String
        ' Funktionsergebnis: liefert zum booleschen Wert eine gemäß der UserOptions formatierte Boolean-Konstante
        sqlBoolKonst = ""
    Try

        ' SQL Server bit columns take 1/0; Access takes true/false.
        If sqlFormat Then
            If bool Then
                sqlBoolKonst = "1"
            Else
                sqlBoolKonst = "0"
            End If
        Else
            If bool Then
                sqlBoolKonst = "true"
            Else
                sqlBoolKonst = "false"
            End If
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    Public Function sqlDateKonst(ByVal Dat As Date, Optional ByVal sqlFormat As Boolean = False) As String
        ' Funktionsergebnis: liefert zum Datumswert eine gemäß der UserOptions formatierte Datums-Konstante
        ' Argumente:
        ' Dat     : Datumswert
        ' -- keine Zeitbehandlung mehr (Time$ = "00:00:00")
        sqlDateKonst = ""
    Try

        If sqlFormat Then
            ' Month/day/year without leading zeros, read with style 101; the time part is dropped.
            sqlDateKonst = "CONVERT(DATETIME, '" & Dat.Month & "/" & Dat.Day & "/" & Dat.Year & "', 101)"
        Else
            sqlDateKonst = "#" & Dat.Month & "/" & Dat.Day & "/" & Dat.Year & "#"
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    Public Function sqlTimeKonst(ByVal zeit As Date, Optional ByVal sqlFormat As Boolean = False) As String
        ' Funktionsergebnis: liefert zur Zeitangabe eine gemäß der UserOptions formatierte Uhrzeit-Konstante
        ' Argumente:
        ' zeit     : Uhrzeit, die umgewandelt werden soll (z.B. "18:23:34")
        sqlTimeKonst = ""
    Try

        If sqlFormat Then
            ' SQL Server gets a plain string without CONVERT. Parts are not padded: 18:03:04 gives
            ' '18:3:4'.
            sqlTimeKonst = "'" & zeit.Hour & ":" & zeit.Minute & ":" & zeit.Second & "'"
        Else
            sqlTimeKonst = "#" & zeit.Hour & ":" & zeit.Minute & ":" & zeit.Second & "#"
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    Public Function sqlDateTime(ByVal DateTime As DateTime, Optional ByVal sqlFormat As Boolean = False) As String
        ' Funktionsergebnis: liefert zum Datumswert eine gemäß der UserOptions formatierte Konstante
        ' Argumente:
        ' DateTime : Datums-/Zeitwert
    Dim s As String
        sqlDateTime = ""
    Try

        ' Precision is whole seconds; milliseconds are dropped, and hours run 0–23.
        s = DateTime.Month & "/" & DateTime.Day & "/" & DateTime.Year & " " &
            DateTime.Hour & ":" & DateTime.Minute & ":" & DateTime.Second

        If sqlFormat Then
            sqlDateTime = "CONVERT(DATETIME, " & "'" & s & "', 101)"
        Else
            ' Access reads #...# literals as month/day/year regardless of the locale.
            sqlDateTime = "#" & s & "#"
        End If

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

End Module
