Option Compare Text

Imports System.Windows
Imports elteTra

''' <summary>
''' One instance holds the state of one document run between startDoku and endDoku, and the public
''' act* fields at the end of the class change how lookups behave.
''' </summary>
Public Class ClassPlatzhalterErsetzen

    'Verwaltung von Platzhaltern (rekursiv)

    'zugehörige Applikation
    Public actApplikation As ClassApplikation

    'zugehöriges Fenster
    Public actWindow As Windows.Window

    'Methode zum Lookup von Platzhalter-Werten
    Public Event selectPlatzhalterDatensatz(ByRef hauptZeile As ClassObjektRecord, ByRef unterZeile As ClassObjektRecord, info As String, immerAlternativeObjAuswahl As Boolean, ByRef erg As Boolean)
    ''' <summary>
    ''' Raised by getPlatzhalter when a relation selection matches more than one row; the handler
    ''' fills relationsZeile, and setting erg to False cancels the run.
    ''' </summary>
    Public Event selectRelationsDatensatz(abfrage As ClassAbfrage, info As String, ByRef relationsZeile As ClassObjektRecord, ByRef erg As Boolean)
    ''' <summary>
    ''' Raised only through raiseUserPlatzhalterWord; a handler sets behandelt to True once it has
    ''' filled the Word range itself.
    ''' </summary>
    Public Event userPlatzhalterWord(platzhalter As String, range As Word.Range, recordOrg As ClassObjektRecord, recordAlternativ As ClassObjektRecord, ByRef behandelt As Boolean)
    ''' <summary>
    ''' Raised by getPlatzhalterValue when a name resolves to no cell; if a handler sets behandelt,
    ''' erg becomes the result and no error prompt is shown.
    ''' </summary>
    Public Event userPlatzhalter(platzhalter As String, recordOrg As ClassObjektRecord, recordAlternativ As ClassObjektRecord, ByRef erg As Object, ByRef behandelt As Boolean)
    ''' <summary>
    ''' Raised only through raiseFertig, which hands the finished Word document to listeners.
    ''' </summary>
    Public Event fertig(doku As Word.Document)

    ''' <summary>
    ''' The window is only stored; the application object is used by every lookup, option read,
    ''' rights check and formula evaluation in this class.
    ''' </summary>
    Public Sub New(applikation As ClassApplikation, Optional fenster As Windows.Window = Nothing)

        Try

            actApplikation = applikation
            actWindow = fenster

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    Public Sub startDoku()

        Try

            ' Fresh collections make sure no related row or alternative row chosen in an earlier
            ' document is reused.
            actRelationData = New Collection
            actAlternativeZeilenDaten = New Collection

            ' The invoice number is read once per document, so every invoice-number placeholder in
            ' this run yields the same value.
            actRechnungsnummer = actApplikation.getRechnungsnummer

            ' Only getPlatzhalter sets this flag, when the invoice-number placeholder is
            ' requested, and endDoku writes back only in that case.
            actRechnungsNrIsUsed = False

            ' Clears a cancel left over from the previous document, because a stale flag would
            ' make every lookup stop at once.
            actAbbruch = False

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    Public Sub endDoku()

        Try

            ' Throws away the cached relation and alternative-row choices so the next document
            ' asks the host again.
            actRelationData.Clear()
            actAlternativeZeilenDaten.Clear()

            ' Hands the number read in startDoku to setRechnungsnummer, but only if at least one
            ' placeholder actually used it during this run.
            If actRechnungsNrIsUsed Then
                actApplikation.setRechnungsnummer(actRechnungsnummer)
            End If

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    ''' <summary>
    ''' Strips the main row's placeholder prefix plus a dot before the lookup: with prefix "Kunde",
    ''' "Kunde.Name" becomes "Name", while "Ort" passes through unchanged. Returns Nothing if the
    ''' name is unknown or an error occurs.
    ''' </summary>
    Public Function getPlatzhalterWertx(platzhalter As String, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, defFallsKeineZeile As ClassObjektDefinition) As ClassPlatzhalterZelle

        Dim zelle As ClassPlatzhalterZelle = Nothing

        Try

            If hauptZeile IsNot Nothing Then
                Dim str0 As String = hauptZeile.actDefinition.actPlatzhalterPrefix

                If str0 <> "" Then
                    str0 = str0 & "."

                    Dim l0 As Integer = Len(str0)

                    If Left(platzhalter, l0) = str0 Then
                        platzhalter = Mid(platzhalter, l0 + 1)
                    End If
                End If
            End If

            zelle = getPlatzhalter(hauptZeile, unterZeile, platzhalter, defFallsKeineZeile)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return zelle

    End Function

    ''' <summary>
    ''' String wrapper around getPlatzhalterValue that converts the value with nzStr; if the lookup
    ''' fails, daten keeps its old content and the result is False.
    ''' </summary>
    Public Function getPlatzhalterStr(platzhalter As String, ByRef daten As String, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, ByRef zelle As ClassPlatzhalterZelle, Optional flagKlartext As Boolean = True, Optional umbruchString As String = vbCr) As Boolean

        Dim erg As Boolean = False

        Try

            Dim data As Object = Nothing

            If Not Me.getPlatzhalterValue(platzhalter, data, hauptZeile, unterZeile, zelle, flagKlartext:=flagKlartext, umbruchString:=umbruchString) Then
                Exit Try
            End If

            daten = nzStr(data)

            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function


    ''' <summary>
    ''' Resolves one name given without braces. A trailing "+" appends a space, "/" appends
    ''' umbruchString, "\" forces the text form and "#" forces the raw value with getZeichen on
    ''' text. A trailing "\sha1" hashes the result, and a leading "=" marks a formula with [ ]
    ''' placeholders. Returns False only on a user No, a cancel or an exception.
    ''' </summary>
    Public Function getPlatzhalterValue(platzhalter As String, ByRef data As Object, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, ByRef zelle As ClassPlatzhalterZelle, Optional flagKlartext As Boolean = True, Optional umbruchString As String = vbCr) As Boolean

        Dim postFix As String
        Dim f As String
        Dim formel As String
        Dim erg As Object = Nothing
        Dim infoFlag As Boolean
        Dim hashFlag As Boolean

        Dim res As Boolean = False

        Try

            data = Nothing
            zelle = Nothing

            ' Right of an empty name returns "", which falls to Case Else, so an empty name is
            ' looked up unchanged.
            postFix = Right(platzhalter, 1)

            Select Case postFix

                Case "+", "/", "\", "#"

                    ' Removes the modifier character before the lookup: "Vorname+" is looked up as
                    ' "Vorname", with a space kept for appending later.
                    platzhalter = Left(platzhalter, Len(platzhalter) - 1)

                    If postFix = "+" Then
                        postFix = " "
                    ElseIf postFix = "/" Then
                        postFix = umbruchString
                    Else

                        ' "#" switches flagKlartext off even if the caller passed True, so the raw
                        ' value reaches getZeichen.
                        flagKlartext = postFix = "\"

                        infoFlag = postFix = "#"

                        postFix = ""

                    End If

                Case Else

                    postFix = ""

            End Select

            ' Checked after the modifier character has been removed, so "Kennwort\sha1+" hashes
            ' first and then appends a space. String.EndsWith ignores Option Compare Text and
            ' matches case-sensitively.
            If platzhalter.EndsWith("\sha1") Then

                hashFlag = True

                ' Example: "Kennwort \sha1" becomes "Kennwort", and the Trim removes the space
                ' before the suffix.
                platzhalter = Trim(Left(platzhalter, platzhalter.Length - 5))

            End If

            ' Inside a formula, square brackets mark placeholders because curly braces already
            ' delimit the outer placeholder in platzhalterErsetzenText. "=[Menge]*[Preis]" has
            ' both replaced with SQL-style constants before eval runs.
            If Left(platzhalter, 1) = "=" Then

                formel = Mid(platzhalter, 2)

                f = formel

                If Not Me.platzhalterErsetzenFormel(f,
                                                    hauptZeile:=hauptZeile,
                                                    unterZeile:=unterZeile,
                                                    prefix:="[",
                                                    suffix:="]",
                                                    dateInSqlFormat:=False) Then

                    ' If the formula failed because the host cancelled a selection, the call stops
                    ' without asking whether to continue.
                    If actAbbruch Then
                        Exit Try

                    ElseIf aBMsgBoxX("Ungültiger Platzhalter in der Formel '{Info1}'. Bearbeitung fortsetzen?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", formel, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then

                        Exit Try

                    Else
                        ' On Yes, a visible marker text becomes the value and the method still
                        ' returns True.
                        data = "<Ungültiger Formel-Platzhalter: " & formel & ">"
                    End If

                ElseIf Not eval(actApplikation, f, erg) Then

                    If aBMsgBoxX("Fehler bei der Auswertung der Formel '{Info1}'. Bearbeitung fortsetzen?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", f, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                        Exit Try
                    Else
                        data = "<Ungültige Formel: " & f & ">"
                    End If

                Else

                    data = erg

                End If

            Else

                ' No defFallsKeineZeile is passed here, so without any row only special
                ' placeholders can resolve.
                zelle = Me.getPlatzhalterWertx(platzhalter, hauptZeile, unterZeile, Nothing)

                ' A cancel raised inside the lookup, for example a refused record selection, ends
                ' the call with False.
                If actAbbruch Then Exit Try

                If zelle Is Nothing Then

                    Dim behandelt As Boolean
                    RaiseEvent userPlatzhalter(platzhalter, hauptZeile, unterZeile, erg, behandelt)

                    If behandelt Then
                        data = erg
                        res = True
                        Exit Try
                    End If

                    If aBMsgBoxX("Ungültiger Platzhalter '{Info1}'. Bearbeitung fortsetzen?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", platzhalter, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                        Exit Try
                    Else
                        data = "<Nicht gefunden: " & platzhalter & ">"
                    End If

                Else

                    ' Raw values are used only when the caller asked for them and the property is
                    ' a standard, non-RTF field. A missing property, relations and object
                    ' references always give the text form.
                    If flagKlartext OrElse zelle.actEigenschaft Is Nothing OrElse zelle.actEigenschaft.actTyp <> eigenschaftTyp.Standard OrElse zelle.actEigenschaft.actIsRtfMemo Then
                        data = zelle.getText
                    Else
                        data = zelle.getValue
                    End If

                    ' Encrypted fields are passed through konvertString only while
                    ' actDatenEntschlüsseln is set; otherwise the stored form is output.
                    If (zelle.actEigenschaft IsNot Nothing) AndAlso zelle.actEigenschaft.actVerschlüsselt And actDatenEntschlüsseln Then
                        data = konvertString(nzStr(data))
                    End If

                End If

            End If

            ' The "#" conversion applies only to text-typed cells, so numbers and dates keep their
            ' raw value.
            If infoFlag AndAlso zelle IsNot Nothing AndAlso zelle.actDatentyp = dbFeldTyp.typText Then
                data = getZeichen(nzStr(data))
            End If

            ' Hashing runs after decryption and getZeichen but before the separator is appended,
            ' so the appended space or break is never part of the hash.
            If hashFlag Then
                data = sha1HashBerechnen(nzStr(data))
            End If

            ' The separator is appended only to a non-empty String. With "{Vorname+}{Name}" and an
            ' empty first name, the output has no leading space.
            If postFix <> "" AndAlso data IsNot Nothing AndAlso data.GetType Is GetType(String) AndAlso nzStr(data) <> "" Then
                data = nzStr(data) & postFix
            End If

            res = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Replaces every {name} in str with its string value. Image cells insert nothing and add their
    ''' file path to bildPfade instead. An empty str returns True and leaves daten untouched. If a
    ''' placeholder fails, the result is False and daten keeps the text as far as it was replaced.
    ''' </summary>
    Public Function platzhalterErsetzenText(str As String, ByRef daten As String, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, Optional bildPfade As Collection = Nothing, Optional platzhalterUrlEncoded As Boolean = False, Optional flagKlartext As Boolean = True) As Boolean

        'bildPfade werden ausgefüllt, wenn hier Platzhalter für Bilder gefunden werden.
        'Nach Verarbeitung müssen die Bilder explizit gelöscht werden!

        Dim pos1 As Integer
        Dim pos2 As Integer
        Dim platzhalter As String
        Dim wert As String
        Dim bildPfad As String
        Dim zelle As ClassPlatzhalterZelle = Nothing

        Dim res As Boolean = False

        Try

            If str = "" Then
                res = True
                Exit Try
            End If

            daten = str

            pos1 = 1

            Do

                ' The search starts at pos1, so text already inserted is skipped on the next pass.
                pos1 = InStr(pos1, daten, "{", vbTextCompare)

                If pos1 = 0 Then
                    Exit Do
                End If

                ' An opening brace with no closing brace ends the scan, and the rest of the text
                ' stays as it is.
                pos2 = InStr(pos1 + 1, daten, "}", vbTextCompare)
                If pos2 = 0 Then Exit Do

                ' Names cannot nest, because the name runs to the first closing brace. Example: in
                ' "Hallo {Name}!" pos1 is 7 and pos2 is 12, so the name is "Name", the four
                ' characters from position 8.
                platzhalter = Mid(daten, pos1 + 1, pos2 - pos1 - 1)
                wert = ""

                ' zelle comes back through ByRef and is Nothing for formula placeholders, so those
                ' never count as images.
                If Not Me.getPlatzhalterStr(platzhalter, wert, hauptZeile, unterZeile, zelle, flagKlartext:=flagKlartext, umbruchString:=vbCr) Then Exit Try

                If (zelle IsNot Nothing) AndAlso zelle.istBild Then

                    If bildPfade IsNot Nothing Then

                        ' The cell's raw value is given to getBildDateiPfad, and an empty path is
                        ' not collected.
                        bildPfad = getBildDateiPfad(actApplikation, nzStr(zelle.getValue))

                        If bildPfad <> "" Then
                            bildPfade.Add(bildPfad)
                        End If

                    End If

                    wert = ""

                End If

                ' Encoding happens before the splice, so the length used to move pos1 is the
                ' encoded length.
                If wert <> "" And platzhalterUrlEncoded Then
                    wert = URLEncodeEx(wert)
                End If

                daten = Left(daten, pos1 - 1) & wert & Mid(daten, pos2 + 1)
                ' Continuing the example: "Meier" turns the text into "Hallo Meier!", and pos1
                ' becomes 7 + 5 = 12, pointing at "!".
                pos1 = pos1 + Len(wert)

            Loop

            res = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Chooses by the first character. "=" is a formula whose placeholders use the given
    ''' delimiters. A braced name returns that single field's value and type. Anything else is
    ''' returned as literal text. datentyp reports the type of erg to the caller.
    ''' </summary>
    Public Function evalFeldFormel(formel As String, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, zielDatentyp As dbFeldTyp, ByRef datentyp As dbFeldTyp, ByRef erg As Object, infoFeld As String, Optional prefixFormelPlatzhalter As String = "{", Optional suffixFormelPlatzhalter As String = "}") As Boolean

        Dim feldFormel As String
        Dim suffix As String
        Dim queryFlag As Boolean
        Dim hashFlag As Boolean = False

        Dim res As Boolean = False

        Try

            datentyp = Nothing
            erg = Nothing

            Dim symbol As String = Left(formel, 1)

            Dim zelle As ClassPlatzhalterZelle

            Select Case symbol

                Case "="

                    formel = Mid(formel, 2)

                    If Not Me.platzhalterErsetzenFormel(formel, hauptZeile, unterZeile, prefixFormelPlatzhalter, suffixFormelPlatzhalter, False) Then
                        Exit Try
                    End If

                    Select Case zielDatentyp

                        Case dbFeldTyp.typLong, dbFeldTyp.typDezimalzahl
                            ' For numeric targets the whole formula is wrapped: "=[Menge]*2" with
                            ' Menge 3 and target typLong is evaluated as "cdbl(3*2)".
                            formel = "cdbl(" & formel & ")"

                    End Select

                    If Not eval(actApplikation, formel, erg) Then

                        aBMsgBox("Fehler bei der Auswertung der Formel '{Info1}' im Feld '{Info2}'", formel, infoFeld, "", False, MessageBoxImage.None, False)

                        Exit Try

                    ElseIf erg Is Nothing Then

                        ' An empty result still gets the target type's default value from
                        ' initData, so the caller receives a typed value.
                        datentyp = zielDatentyp
                        erg = initData(datentyp)

                    Else

                        ' Otherwise the type is taken from the runtime type of the evaluated
                        ' result, not from zielDatentyp.
                        datentyp = getObjektTyp(erg.GetType)

                    End If

                Case "{"

                    ' Drops the first and last character on the assumption that the text ends in
                    ' "}": "{Preis\}" becomes "Preis\".
                    feldFormel = Mid(formel, 2, Len(formel) - 2)

                    suffix = Right(feldFormel, 1)

                    Select Case suffix

                        ' "+" and "/" are only stripped and have no further effect here. "\"
                        ' selects the text form, and "#" the raw value with getZeichen for text.
                        Case "\", "+", "/", "#"

                            feldFormel = Left(feldFormel, Len(feldFormel) - 1)

                            queryFlag = suffix = "\"
                            hashFlag = suffix = "#"

                        Case Else

                            queryFlag = False

                    End Select

                    zelle = getPlatzhalterWertx(feldFormel, hauptZeile, unterZeile, Nothing)

                    If actAbbruch Then Exit Try

                    If zelle Is Nothing Then

                        ' On Yes, the result is True while erg and datentyp stay Nothing, so
                        ' callers must cope with an empty result.
                        If aBMsgBoxX("Ungültiger Platzhalter '{Info1}'. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", feldFormel, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.Yes Then
                            res = True
                        End If

                        Exit Try

                    End If

                    If queryFlag Then
                        erg = zelle.getText
                    Else
                        erg = zelle.getValue
                    End If

                    datentyp = zelle.actDatentyp

                    ' Uses the cell's own type, so "#" has no effect on non-text fields.
                    If hashFlag And datentyp = dbFeldTyp.typText Then
                        erg = getZeichen(nzStr(erg))
                    End If

                Case Else

                    ' Text that is neither a formula nor a braced name is returned as a text
                    ' literal.
                    datentyp = dbFeldTyp.typText
                    erg = formel

            End Select

            res = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Replaces each placeholder between prefix and suffix with an SQL-style constant built by
    ''' objToSqlConst with "'" as quote. A trailing "\" inserts the text form typed as text;
    ''' otherwise the raw value is inserted with the field's type. Any unresolved name shows a
    ''' message and returns False with the formula partly replaced.
    ''' </summary>
    Public Function platzhalterErsetzenFormel(ByRef formel As String, hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, Optional prefix As String = "{", Optional suffix As String = "}", Optional dateInSqlFormat As Boolean = False, Optional defFallsKeineZeile As ClassObjektDefinition = Nothing) As Boolean

        Dim pos1, pos2 As Integer
        Dim platzhalter As String
        Dim wert As String
        Dim sqlWert As Object
        Dim feldSuffix As String
        Dim queryFlag As Boolean
        Dim feldTyp As dbFeldTyp
        Dim zelle As ClassPlatzhalterZelle

        Dim res As Boolean = False

        Try

            pos1 = 1

            Do

                ' The search resumes after the last inserted value, so placeholder characters
                ' inside a value are never expanded.
                pos1 = InStr(pos1, formel, prefix, vbTextCompare)

                If pos1 = 0 Then Exit Do

                pos2 = InStr(pos1 + 1, formel, suffix, vbTextCompare)

                If pos2 = 0 Then Exit Do

                platzhalter = Mid(formel, pos1 + 1, pos2 - pos1 - 1)

                feldSuffix = Right(platzhalter, 1)

                If feldSuffix = "\" Then
                    platzhalter = Left(platzhalter, platzhalter.Length - 1)
                    queryFlag = True
                Else
                    queryFlag = False
                End If

                ' defFallsKeineZeile lets names resolve against a definition when no row is given,
                ' for example while building a selection.
                zelle = Me.getPlatzhalterWertx(platzhalter, hauptZeile, unterZeile, defFallsKeineZeile)

                ' The cancel is checked before the Nothing test, so a refused selection does not
                ' also produce an invalid-placeholder message.
                If actAbbruch Then Exit Try

                If zelle Is Nothing Then
                    aBMsgBox("Ungültiger Platzhalter '{Info1}'.", platzhalter, "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If

                If queryFlag Then
                    sqlWert = zelle.getText
                    feldTyp = dbFeldTyp.typText
                Else
                    sqlWert = zelle.getValue
                    feldTyp = zelle.actDatentyp
                End If

                ' Dates are written in SQL format only when dateInSqlFormat is set.
                wert = objToSqlConst(sqlWert, feldTyp, dateInSqlFormat, "'")

                formel = Left(formel, pos1 - 1) & wert & Mid(formel, pos2 + 1)
                ' pos1 moves past the inserted constant, so the scan continues after the value
                ' just inserted.
                pos1 = pos1 + Len(wert)

            Loop

            res = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Core recursive resolver. It splits off the first path segment, answers option, user and
    ''' definition-level special placeholders, then reads a field, follows an object reference or
    ''' selection list, or follows a relation, and finally calls itself with the rest of the path
    ''' and the record reached. It returns Nothing when a step cannot resolve.
    ''' </summary>
    Public Function getPlatzhalter(hauptZeile As ClassObjektRecord, unterZeile As ClassObjektRecord, platzhalter As String, def As ClassObjektDefinition) As ClassPlatzhalterZelle

        Dim ok As Boolean
        Dim info As String = ""
        Dim subPlatzhalter As String = ""
        Dim i As Integer
        Dim eigenschaft As ClassObjektEigenschaft
        Dim platzhalterRecord As ClassObjektRecord
        Dim platzhalterRecordset As ClassObjektRecordset
        Dim platzhalterInstanz As String
        Dim platzhalterWert As Object = Nothing
        Dim platzhalterZeile As ClassObjektRecord
        Dim platzhalterDef As ClassObjektDefinition
        Dim platzhalterUnterZeile As ClassObjektRecord
        Dim instanzID As String
        Dim relationsdaten As String = ""
        Dim zelle As ClassPlatzhalterZelle
        Dim auswahlliste As ClassAuswahllisteSystem
        Dim selektion As String
        Dim pos As Integer
        Dim listenFeld As String
        Dim listenEigenschaft As ClassAuswahllisteDef
        Dim abfrage As ClassAbfrage
        Dim platzhalterSelektion As String
        Dim relationsZeilenNr As Integer = 0

        Dim erg As ClassPlatzhalterZelle = Nothing

        Try

            'Spezial-Platzhalter
            If unterZeile IsNot Nothing Then
                ' The sub row takes precedence over the main row as the record the name is read
                ' from.
                platzhalterRecord = unterZeile
            ElseIf hauptZeile IsNot Nothing Then
                platzhalterRecord = hauptZeile
            Else
                platzhalterRecord = Nothing
            End If

            If platzhalterRecord IsNot Nothing Then
                ' The def argument is replaced whenever a row exists; it only matters when both
                ' rows are Nothing.
                def = platzhalterRecord.actDefinition
            End If

            ' As used here, zerlegePlatzhalter returns the head segment in info, an optional
            ' relation row number and the remaining path in subPlatzhalter.
            If Not zerlegePlatzhalter(platzhalter, info, relationsZeilenNr, subPlatzhalter) Then Exit Try

            ' Only the sub-names listed below are answered in these option groups; all others fall
            ' through to the generic lookup further down.
            Select Case info

                Case "Datenbank-Optionen"

                    If subPlatzhalter = "Rechnungsnummer" Then
                        ' Returns the number read in startDoku and marks it as used, so endDoku
                        ' writes it back.
                        erg = New ClassPlatzhalterZelle(actRechnungsnummer, dbFeldTyp.typLong)
                        actRechnungsNrIsUsed = True
                        Exit Try
                    Else
                        'Standard-Datenbank-Optionen; hier nur auswerten, wofür es einen Platzhalter gibt:
                    End If

                Case "Lokale Datenbank-Optionen"

                Case "Benutzer-Optionen"

                    Select Case subPlatzhalter

                        Case "VEMA-Key"
                            platzhalterWert = nzStr(actApplikation.getGlobalUserOption("userAppOpts", "VEMA-Key", dbFeldTyp.typText, "", False))
                            erg = New ClassPlatzhalterZelle(platzhalterWert, dbFeldTyp.typText)
                            Exit Try

                        Case "crestfinanz-Benutzer"
                            platzhalterWert = nzStr(actApplikation.getGlobalUserOption("userAppOpts", "crestfinanzUser", dbFeldTyp.typText, "", False))
                            erg = New ClassPlatzhalterZelle(platzhalterWert, dbFeldTyp.typText)
                            Exit Try

                        Case "crestfinanz-Passwort"
                            ' This stored password is decrypted with konvertString and returned
                            ' only as its hash, never in clear.
                            platzhalterWert = sha1HashBerechnen(konvertString(nzStr(actApplikation.getGlobalUserOption("userAppOpts", "crestfinanzPassword", dbFeldTyp.typText, "", False))))
                            erg = New ClassPlatzhalterZelle(platzhalterWert, dbFeldTyp.typText)
                            Exit Try

                        Case Else
                            'Standard-Benutzer-Optionen; hier nur auswerten, wofür es einen Platzhalter gibt:

                    End Select

                Case "Lokale Optionen"

                    'Standard-lokale-Optionen; hier nur auswerten, wofür es einen Platzhalter gibt:

            End Select

            ' "Benutzer.x" resolves x against the current user's record. That record is loaded
            ' once and kept in actBenutzerZeile for the life of this instance, and startDoku does
            ' not reset it.
            If info = "Benutzer" And subPlatzhalter <> "" Then

                platzhalterDef = actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True)

                If platzhalterDef Is Nothing Then Exit Try

                If actBenutzerZeile Is Nothing And actApplikation.actIDMitarbeiter <> "" Then
                    If actBenutzerPlatzhalterOhneRechte Then
                        Dim dbRec As ClassDbRecord = actApplikation.getRecordOhneRechtePrüfung(platzhalterDef.actIDObjekt, actApplikation.actIDMitarbeiter)
                        If dbRec IsNot Nothing Then
                            actBenutzerZeile = New ClassObjektRecord(actApplikation, platzhalterDef, actApplikation.actIDMitarbeiter, dbRec)
                        End If
                    Else
                        actBenutzerZeile = newObjektRecord(actApplikation,
                                                           platzhalterDef,
                                                           actApplikation.actIDMitarbeiter,
                                                           deleteAuswahl.alle,
                                                           "*",
                                                           True,
                                                           False)
                    End If

                End If

                ' If there is no user ID or the load fails, the recursion runs with no row and can
                ' only resolve against platzhalterDef.
                erg = Me.getPlatzhalter(actBenutzerZeile, Nothing, subPlatzhalter, platzhalterDef)

                Exit Try

            End If

            ' Without any definition there is nothing to look the name up in.
            If def Is Nothing Then Exit Try

            ' A special placeholder defined on the definition either starts with "=" and is a
            ' formula using braces, or is an alias path that is resolved again.
            platzhalterInstanz = getSpezialPlatzhalter(actApplikation, def, info, False)
            If platzhalterInstanz <> "" Then

                If Left(platzhalterInstanz, 1) = "=" Then

                    platzhalterWert = Nothing

                    ' Without rows the formula is not evaluated, and the result is empty text.
                    If hauptZeile IsNot Nothing Or unterZeile IsNot Nothing Then

                        Dim f As String = Mid(platzhalterInstanz, 2)

                        If Not Me.platzhalterErsetzenFormel(f, hauptZeile, unterZeile, "{", "}", False) Then
                            Exit Try
                        End If

                        If Not eval(actApplikation, f, platzhalterWert) Then
                            aBMsgBox("Fehler bei der Auswertung der Formel '{Info1}'", f, "", "", False, MessageBoxImage.None, False)
                            Exit Try
                        End If

                    End If

                    erg = New ClassPlatzhalterZelle(nzStr(platzhalterWert), dbFeldTyp.typText)

                Else

                    If subPlatzhalter <> "" Then
                        ' The remaining path is kept: alias "Anschrift" for "Adr" turns "Adr.Ort"
                        ' into "Anschrift.Ort".
                        platzhalterInstanz &= "." & subPlatzhalter
                    End If

                    erg = Me.getPlatzhalter(hauptZeile, unterZeile, platzhalterInstanz, def)

                End If

                Exit Try

            End If

            eigenschaft = Nothing
            zelle = Nothing

            ' getPlatzhalterInfos may switch platzhalterRecord to the main row, or set it to
            ' Nothing when the user lacks rights.
            If Me.getPlatzhalterInfos(def, hauptZeile, info, platzhalterRecord, zelle, eigenschaft) = False Then
                Exit Try
            End If

            ' With no remaining path, the value of the field itself is wanted.
            If subPlatzhalter = "" Then

                'Platzhalter für Zeileninfos

                If eigenschaft Is Nothing Then
                    Exit Try
                End If

                ' A relation named on its own yields all related rows as one multi-line text.
                If eigenschaft.actTyp = eigenschaftTyp.Relation Then

                    'Relationsinfos abfragen

                    If platzhalterRecord IsNot Nothing Then

                        platzhalterRecordset = platzhalterRecord.getRelationObjektRecordset(eigenschaft, True, "", Nothing, "")

                        If platzhalterRecordset IsNot Nothing Then

                            For i = 1 To platzhalterRecordset.Count

                                platzhalterZeile = platzhalterRecordset.getRecord(i)

                                If platzhalterZeile IsNot Nothing Then

                                    If relationsdaten <> "" Then
                                        relationsdaten &= vbCrLf
                                    End If

                                    getRelationsdatenAlsString(platzhalterZeile, relationsdaten, platzhalterZeile.actDefinition.actBezeichnung)

                                End If
                            Next

                        End If

                    End If

                    zelle = New ClassPlatzhalterZelle(relationsdaten, dbFeldTyp.typText)

                Else

                    ' Without a row, an empty cell typed by the property is returned.
                    If platzhalterRecord Is Nothing Then
                        zelle = New ClassPlatzhalterZelle(Nothing, eigenschaft)
                    End If

                    ' Unless the property opts out, a sub row whose value is null inherits the
                    ' main row's value for the same property.
                    If unterZeile IsNot Nothing And eigenschaft.actDontCopyFromParent = False Then

                        If isNull(zelle.getValue, eigenschaft.actDatentypUser) Then
                            zelle = New ClassPlatzhalterZelle(hauptZeile, eigenschaft)
                        End If

                    End If

                End If

                erg = zelle

                Exit Try

            End If

            If eigenschaft IsNot Nothing Then

                ' An object property is followed into the referenced object's definition for the
                ' rest of the path.
                If eigenschaft.actTyp = eigenschaftTyp.Objekt Then

                    def = eigenschaft.getUnterObjektDefinition(Nothing)

                    ' Returns the row's bound value if it is among the candidates loaded by the
                    ' property's selection, otherwise the first candidate. With candidates A, B, C
                    ' and bound value B the result is B; with bound value X it is A; with no
                    ' candidates it is "".
                    If subPlatzhalter = "ErsterListenEintrag" Then

                        platzhalterWert = Nothing

                        platzhalterSelektion = checkSelektionPlatzhalter(actApplikation, hauptZeile, eigenschaft.actSelektion, eigenschaft.actDefHauptgruppe, Nothing)

                        platzhalterRecordset = actApplikation.loadRecords(def,
                                                                          "system_ID",
                                                                          platzhalterSelektion,
                                                                          def.actSortierung,
                                                                          0,
                                                                          True,
                                                                          deleteAuswahl.alle,
                                                                          Nothing,
                                                                          Nothing)


                        If platzhalterRecordset Is Nothing Then Exit Try

                        For Each platzhalterRecord In platzhalterRecordset
                            If platzhalterWert Is Nothing OrElse nzStr(hauptZeile.getValue(eigenschaft.actGebundenAn)) = platzhalterRecord.actIDInstanz Then
                                platzhalterWert = platzhalterRecord.actIDInstanz
                            End If
                        Next

                        erg = New ClassPlatzhalterZelle(nzStr(platzhalterWert), dbFeldTyp.typText)

                        Exit Try

                    End If

                    platzhalterUnterZeile = Nothing

                    If platzhalterRecord IsNot Nothing Then

                        ' The referenced row is read from the cell that getPlatzhalterInfos built
                        ' for this property.
                        platzhalterZeile = zelle.getObjektZeile(False)
                        If platzhalterZeile Is Nothing Then
                            platzhalterRecord = Nothing
                        ElseIf Not actApplikation Is Nothing Then
                            ' Without the right to open the target definition, the rest of the
                            ' path resolves against no row and comes out empty.
                            If Not actApplikation.getRechtÖffnen(platzhalterZeile.actDefinition) Then
                                platzhalterRecord = Nothing
                            End If
                        End If

                        If platzhalterRecord IsNot Nothing Then

                            platzhalterRecord = platzhalterZeile

                            ' A reference back to the main row itself needs no alternative
                            ' selection.
                            If platzhalterRecord.isEqual(hauptZeile) Then

                                platzhalterUnterZeile = Nothing

                            Else

                                instanzID = platzhalterRecord.actDefinition.actIDObjekt & "/" & platzhalterRecord.actIDInstanz

                                ' The host's choice for this referenced row is cached per document
                                ' under "objectID/instanceID", so it is asked only once.
                                platzhalterRecord = findAlternativeZeileDaten(instanzID & "/Hauptzeile")

                                If platzhalterRecord IsNot Nothing Then
                                    platzhalterUnterZeile = findAlternativeZeileDaten(instanzID & "/Unterzeile")
                                Else

                                    unterZeile = Nothing

                                    ok = True
                                    ' The handler may replace both the main row and the sub row;
                                    ' ok False cancels the whole run.
                                    RaiseEvent selectPlatzhalterDatensatz(platzhalterZeile, unterZeile, eigenschaft.actBezeichnung, eigenschaft.actImmerAlternativeObjAuswahl, ok)

                                    If Not ok Then
                                        actAbbruch = True
                                        Exit Try
                                    Else
                                        platzhalterRecord = platzhalterZeile
                                        platzhalterUnterZeile = unterZeile
                                        ' Both keys are stored together, the sub row possibly as
                                        ' Nothing, so the lookup above finds them as a pair.
                                        actAlternativeZeilenDaten.Add(platzhalterRecord, instanzID & "/Hauptzeile")
                                        actAlternativeZeilenDaten.Add(platzhalterUnterZeile, instanzID & "/Unterzeile")
                                    End If

                                End If

                            End If

                        End If

                    End If

                    ' Reloads the rows before reading so the values are current.
                    If platzhalterRecord IsNot Nothing Then platzhalterRecord.reload(False)
                    If platzhalterUnterZeile IsNot Nothing Then platzhalterUnterZeile.reload(False)
                    zelle = Me.getPlatzhalter(platzhalterRecord, platzhalterUnterZeile, subPlatzhalter, def)

                    If zelle Is Nothing Then
                        ' Empty text rather than Nothing, so callers do not report an empty
                        ' reference as an unknown placeholder.
                        erg = New ClassPlatzhalterZelle("", dbFeldTyp.typText)
                    Else
                        erg = zelle
                    End If

                    Exit Try

                Else

                    ' For a selection-list property, the row's stored value is used to look up
                    ' another column in the list's table.
                    listenEigenschaft = getAuswahllisteDef(actApplikation, eigenschaft)

                    If listenEigenschaft IsNot Nothing Then

                        auswahlliste = listenEigenschaft.actSystemListe

                        If auswahlliste IsNot Nothing Then

                            If auswahlliste.actCodeFeld <> "" Then
                                ' The filter matches the list's code field when it has one,
                                ' otherwise its info field.
                                selektion = getFeldSelektion(auswahlliste.actCodeFeld, dbFeldTyp.typText, platzhalterRecord.getValue(eigenschaft), False, Nothing, "", "", True)
                            Else
                                selektion = getFeldSelektion(auswahlliste.actInfoFeld, dbFeldTyp.typText, platzhalterRecord.getValue(eigenschaft), False, Nothing, "", "", True)
                            End If

                            platzhalterSelektion = eigenschaft.actSelektion

                            If platzhalterSelektion <> "" Then
                                ' The property's own selection may contain placeholders, which are
                                ' resolved against the current row and then combined with AND.
                                If Not platzhalterErsetzenFormel(platzhalterSelektion, platzhalterRecord, Nothing, "{", "}", False) Then Exit Try
                                selektion = appendBedingung(selektion, platzhalterSelektion, "AND")
                            End If

                            ' "A/B" passes A and B separately to dLookupSel; without a slash both
                            ' arguments get the same name.
                            pos = InStr(subPlatzhalter, "/", vbTextCompare)

                            If pos = 0 Then
                                listenFeld = subPlatzhalter
                            Else
                                listenFeld = Mid(subPlatzhalter, pos + 1)
                                subPlatzhalter = Left(subPlatzhalter, pos - 1)
                            End If

                            If Not actProgrammDatenbank.actPrgDbInterface.dLookupSel(auswahlliste.actTabelle, subPlatzhalter, selektion, platzhalterWert, "", listenFeld) Then Exit Try

                            erg = New ClassPlatzhalterZelle(platzhalterWert, dbFeldTyp.typText)

                            Exit Try

                        End If

                    End If

                End If

            End If

            'PlatzhalterDefinition oder Relation zu PlatzhalterDefinition holen:
            platzhalterDef = Nothing
            ' Generic case: info names a relation, including inherited ones, and platzhalterDef
            ' receives the target definition.
            eigenschaft = findRelationInclAbleitungen(def, info, platzhalterDef)
            If eigenschaft Is Nothing Then Exit Try

            'Platzhalter-Record holen:
            If platzhalterRecord IsNot Nothing Then

                ' Without the open right, or for an unsaved row, the rest of the path resolves
                ' against no row.
                If (Not actApplikation.getRechtÖffnen(platzhalterDef) OrElse platzhalterRecord.isNew) Then
                    platzhalterRecord = Nothing
                Else

                    platzhalterZeile = Nothing

                    ' The cache key is built from the source object, the bound field, the target
                    ' object and the source instance.
                    instanzID = def.actIDObjekt & "/" & eigenschaft.actGebundenAn & "/" & platzhalterDef.actIDObjekt & "/" & platzhalterRecord.actIDInstanz

                    ' When the placeholder gives no row number, the instance default
                    ' actRelationsPlatzhalterZeilenNr applies.
                    If relationsZeilenNr = 0 And actRelationsPlatzhalterZeilenNr > 0 Then
                        relationsZeilenNr = actRelationsPlatzhalterZeilenNr
                    End If

                    ' Row 0 means one related record. If more than one matches, the host picks one
                    ' through selectRelationsDatensatz, and the choice is cached per document
                    ' under a key ending in "/0".
                    If relationsZeilenNr = 0 Then

                        instanzID = instanzID & "/" & relationsZeilenNr

                        If Not actRelationData.Contains(instanzID) Then

                            listenFeld = eigenschaft.getRelationSelektion(platzhalterRecord.actIDInstanz)

                            If actApplikation.getCount(platzhalterDef.actIDObjekt, listenFeld, deleteAuswahl.alle, "") > 1 Then

                                abfrage = actApplikation.newAbfrage(platzhalterDef, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.NurListe, Nothing, listenFeld, deleteAuswahl.alle)

                                RaiseEvent selectRelationsDatensatz(abfrage, eigenschaft.actBezeichnung, platzhalterZeile, ok)

                                If Not ok Then
                                    actAbbruch = True
                                    Exit Try
                                End If

                            ElseIf Not actApplikation.loadRecordSel(platzhalterZeile,
                                                                    platzhalterDef,
                                                                    "*",
                                                                    listenFeld,
                                                                    platzhalterDef.actSortierung,
                                                                    True,
                                                                    deleteAuswahl.alle,
                                                                    False,
                                                                    "") Then
                                Exit Try

                            End If

                            ' The result is cached even when no row was found, so the query is not
                            ' repeated during this document.
                            actRelationData.Add(platzhalterZeile, instanzID)

                        End If

                        platzhalterRecord = actRelationData(instanzID)

                    Else

                        ' For a numbered row, the whole related recordset is cached under the key
                        ' without a number, and getRecord picks the n-th entry, for example the
                        ' second record for 2.
                        If Not actRelationData.Contains(instanzID) Then

                            platzhalterRecordset = platzhalterRecord.getRelationObjektRecordset(eigenschaft, True, "", platzhalterDef, "")

                            If platzhalterRecordset Is Nothing Then Exit Try

                            actRelationData.Add(platzhalterRecordset, instanzID)

                        End If

                        platzhalterRecordset = actRelationData(instanzID)

                        platzhalterRecord = platzhalterRecordset.getRecord(relationsZeilenNr)

                    End If

                End If

            End If

            'Rekursion:
            erg = Me.getPlatzhalter(platzhalterRecord, Nothing, subPlatzhalter, platzhalterDef)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Finds the property for a placeholder name in def, and falls back to the main row's
    ''' definition, switching platzhalterRecord to that row. It returns True even when nothing is
    ''' found, leaving eigenschaft Nothing. A cell is built only for a non-relation property with a
    ''' record.
    ''' </summary>
    Public Function getPlatzhalterInfos(def As ClassObjektDefinition, hauptRecord As ClassObjektRecord, feld As String, ByRef platzhalterRecord As ClassObjektRecord, ByRef platzhalterZelle As ClassPlatzhalterZelle, ByRef eigenschaft As ClassObjektEigenschaft) As Boolean

        Dim res As Boolean = False

        Try

            platzhalterZelle = Nothing

            eigenschaft = def.findEigenschaftPlatzhalter(feld)

            'falls nicht gefunden, wird in der Hauptzeile weiter gesucht:
            If eigenschaft Is Nothing AndAlso hauptRecord IsNot Nothing AndAlso Not hauptRecord Is platzhalterRecord Then

                ' If the property is found only in the main row's definition, later reads and
                ' rights checks use that row and definition.
                eigenschaft = hauptRecord.actDefinition.findEigenschaftPlatzhalter(feld)

                If eigenschaft IsNot Nothing Then
                    platzhalterRecord = hauptRecord
                    def = hauptRecord.actDefinition
                End If

            End If

            If eigenschaft Is Nothing Then
                res = True
                Exit Try
            End If

            'Testen, ob das Öffnen der Eigenschaft erlaubt ist:
            If eigenschaft IsNot Nothing AndAlso eigenschaft.actTyp <> eigenschaftTyp.Relation Then

                ' A denied open right keeps the property but drops the record, so the value comes
                ' out empty instead of failing.
                If Not Me.actApplikation.getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then
                    platzhalterRecord = Nothing
                    res = True
                    Exit Try
                End If

            End If

            If platzhalterRecord IsNot Nothing AndAlso eigenschaft.actTyp <> eigenschaftTyp.Relation Then
                platzhalterZelle = New ClassPlatzhalterZelle(platzhalterRecord, eigenschaft)
            End If

            res = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Appends a row as "Label: value" lines, then its related rows one tab deeper, recursively. It
    ''' skips relations, fields not marked for automatic reports, excluded fields, system fields and
    ''' the parent link field.
    ''' </summary>
    Private Sub getRelationsdatenAlsString(zeile As ClassObjektRecord, ByRef relationsdaten As String, Optional vorsatz As String = "", Optional zeilenEinschub As String = "")

        Dim eigenschaft As ClassObjektEigenschaft
        Dim eigenschaften As Collection
        Dim feldErg As String
        Dim platzhalterRecordset As ClassObjektRecordset
        Dim platzhalterRecord As ClassObjektRecord
        Dim platzhalterDef As ClassObjektDefinition
        Dim i As Integer

        Try

            If vorsatz <> "" Then
                If relationsdaten <> "" Then
                    relationsdaten &= vbCrLf
                End If

                If zeilenEinschub <> "" Then
                    relationsdaten &= zeilenEinschub
                End If

                ' The header line names the row's definition. Because the caller in getPlatzhalter
                ' has already added a line break, records after the first are separated by an
                ' empty line.
                relationsdaten &= vorsatz & ":"
            End If

            platzhalterDef = zeile.actDefinition

            eigenschaften = platzhalterDef.getFormularEigenschaften

            For Each eigenschaft In eigenschaften

                ' Only fields whose text is not empty produce a line.
                If eigenschaft.actTyp <> eigenschaftTyp.Relation And eigenschaft.actAutoBerichtFeld And Not eigenschaft.actNoReport And Not eigenschaft.actIsStandardSystemFeld And eigenschaft.actGebundenAn <> platzhalterDef.actVaterFeld Then

                    feldErg = zeile.getText(eigenschaft, False)

                    If feldErg <> "" Then

                        If relationsdaten <> "" Then
                            relationsdaten &= vbCrLf
                        End If

                        If zeilenEinschub <> "" Then
                            relationsdaten &= zeilenEinschub
                        End If

                        relationsdaten &= eigenschaft.actBezeichnung & ": " & feldErg

                    End If

                End If

            Next

            eigenschaften = platzhalterDef.getRelationenEigenschaften

            For Each eigenschaft In eigenschaften

                platzhalterRecordset = zeile.getRelationObjektRecordset(eigenschaft, True, "", Nothing, "")

                If platzhalterRecordset IsNot Nothing Then

                    For i = 1 To platzhalterRecordset.Count

                        platzhalterRecord = platzhalterRecordset.getRecord(i)

                        If platzhalterRecord IsNot Nothing Then
                            ' Nested relations get the current indent plus one tab, so the nesting
                            ' depth shows as indentation.
                            getRelationsdatenAlsString(platzhalterRecord, relationsdaten, platzhalterRecord.actDefinition.actBezeichnung, zeilenEinschub & vbTab)
                        End If
                    Next

                End If

            Next

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    ''' <summary>
    ''' Returns the cached alternative row for a key, or Nothing when the key is empty, unknown or
    ''' was stored as Nothing.
    ''' </summary>
    Private Function findAlternativeZeileDaten(key As String) As ClassObjektRecord

        Dim erg As ClassObjektRecord = Nothing

        Try

            If key = "" Then Exit Try

            If Not Me.actAlternativeZeilenDaten.Contains(key) Then Exit Try

            erg = actAlternativeZeilenDaten(key)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Lets other code raise userPlatzhalterWord; returns True only if a handler reported the
    ''' placeholder as handled.
    ''' </summary>
    Public Function raiseUserPlatzhalterWord(platzhalter As String, range As Word.Range, recordOrg As ClassObjektRecord, recordAlternativ As ClassObjektRecord) As Boolean

        Dim behandelt As Boolean = False

        Try

            RaiseEvent userPlatzhalterWord(platzhalter, range, recordOrg, recordAlternativ, behandelt)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return behandelt

    End Function

    ''' <summary>
    ''' Lets other code raise fertig after a document has been produced.
    ''' </summary>
    Public Sub raiseFertig(doku As Word.Document)

        Try

            RaiseEvent fertig(doku)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    ''' <summary>
    ''' When set, getPlatzhalterValue decrypts encrypted fields before output.
    ''' </summary>
    Public actDatenEntschlüsseln As Boolean = False
    ''' <summary>
    ''' When set, the current user's record for "Benutzer" placeholders is loaded without a rights
    ''' check.
    ''' </summary>
    Public actBenutzerPlatzhalterOhneRechte As Boolean = False
    ''' <summary>
    ''' Default relation row number used when a placeholder gives none; 0 selects the single-record
    ''' path.
    ''' </summary>
    Public actRelationsPlatzhalterZeilenNr As Integer = 0

    ''' <summary>
    ''' Cached current-user record, filled on first use and kept across documents.
    ''' </summary>
    Private actBenutzerZeile As ClassObjektRecord = Nothing

    ''' <summary>
    ''' Per-document cache of chosen related rows or recordsets, keyed by the relation instance
    ''' string.
    ''' </summary>
    Private actRelationData As New Collection
    Private actAlternativeZeilenDaten As New Collection

    ''' <summary>
    ''' Invoice number read in startDoku; every invoice-number placeholder in the run returns it.
    ''' </summary>
    Private actRechnungsnummer As Integer
    Private actRechnungsNrIsUsed As Boolean

    ''' <summary>
    ''' Set when the host refuses a record selection; every lookup path checks it and stops.
    ''' </summary>
    Public actAbbruch As Boolean = False

End Class
