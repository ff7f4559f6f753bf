' Holds the mapping of one source column of an import table onto a target object definition and
' property, plus its kind, a match flag, a fixed target value and a keyed set of value codings.
' init reads these settings from a parameter store keyed by the column name, and speichern writes
' them back under the same keys; the codings travel as "source>target" pairs joined by semicolons,
' which setKodierungen parses. initKodierungen seeds codings from the distinct values of the
' source column, and getZielKodierung later translates incoming values through them. getValue and
' setValue expose the settings by string key for an editor. Option Compare Text makes every plain
' string =, <> and Select Case here case-insensitive, and each method reports its own exceptions
' through ModulMeldung.showError and returns its default result.
Option Compare Text

Imports elteTra

Public Class ClassFeldZuordnung
    Public actImportSchema As ClassImportSchema
    Public actFeld As String
    Public actQuellDatentyp As String
    Public actZielDefinition As elteTra.ClassObjektDefinition
    Public actZielEigenschaft As elteTra.ClassObjektEigenschaft
    Public actAbgleichFeld As Boolean
    Public actTyp As feldTyp
    Public actZielWert As Object
    ''' <summary>
    ''' Keyed by nzStr of each coding's source value, so one source value maps to at most one
    ''' coding; Collection keys are compared case-insensitively.
    ''' </summary>
    Private actKodierungen As Collection

    ''' <summary>
    ''' Stored as its integer value under the "Typ" parameter; only standard seeds codings from the
    ''' column, and only the other kinds carry actZielWert.
    ''' </summary>
    Public Enum feldTyp
        standard = 1
        konstante = 2
        verweis = 3
        formel = 4
    End Enum

    ''' <summary>
    ''' Leaves every field at its neutral default; kopie builds on this constructor and then
    ''' overwrites the fields.
    ''' </summary>
    Public Sub New()
        Try
            actImportSchema = Nothing
            actFeld = ""
            actQuellDatentyp = ""
            actZielDefinition = Nothing
            actZielEigenschaft = Nothing
            actAbgleichFeld = False
            actTyp = feldTyp.standard
            actZielWert = Nothing
            actKodierungen = New Collection
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Binds the mapping to a schema and column only; target definition, property and codings stay
    ''' empty until init or setValue fills them.
    ''' </summary>
    Public Sub New(importschema As ClassImportSchema, feld As String, quellDatentyp As String)
        Try
            actImportSchema = importschema
            actFeld = feld
            actQuellDatentyp = quellDatentyp
            actZielDefinition = Nothing
            actZielEigenschaft = Nothing
            actAbgleichFeld = False
            actTyp = feldTyp.standard
            actZielWert = Nothing
            actKodierungen = New Collection
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Even with all settings given, the codings start empty and must be added through addKodierung
    ''' or setKodierungen.
    ''' </summary>
    Public Sub New(importschema As ClassImportSchema, feld As String, quellDatentyp As String, _
                   zielDef As elteTra.ClassObjektDefinition, zielEigenschaft As elteTra.ClassObjektEigenschaft,
                   abgleichFeld As Boolean, typ As feldTyp, zielWert As Object)
        Try
            actImportSchema = importschema
            actFeld = feld
            actQuellDatentyp = quellDatentyp
            actZielDefinition = zielDef
            actZielEigenschaft = zielEigenschaft
            actAbgleichFeld = abgleichFeld
            actTyp = typ
            actZielWert = zielWert
            actKodierungen = New Collection
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string when no target definition is set; the GoTo jumps past the read to
    ''' the label inside the Try.
    ''' </summary>
    Public Function getIDObjekt() As String
        Dim result As String = ""
        Try
            If actZielDefinition Is Nothing Then GoTo findeDefinitionExit
            result = actZielDefinition.actIDObjekt
findeDefinitionExit:
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the bound name of the target property, the same key that init looks up and that
    ''' nichtErlaubteEigenschaften is checked against, or an empty string when none is set.
    ''' </summary>
    Public Function getGebundenAn() As String
        Dim result As String = ""
        Try
            If actZielEigenschaft Is Nothing Then GoTo findeDefinitionExit
            result = actZielEigenschaft.actGebundenAn
findeDefinitionExit:
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Loads the settings stored for actFeld; when the target is rejected by the address filter it
    ''' returns before touching any field, so the object keeps its earlier state.
    ''' </summary>
    Public Sub init(applikation As dalteVio.ClassApplikation, zuordnung As elteTra.ClassParameter, nurAdressdaten As Boolean, nurIDZielObjekt As String, nichtErlaubteEigenschaften As Collection)
        Dim idZielObjekt As String
        Dim zielDef As elteTra.ClassObjektDefinition
        Dim zielEigenschaft As elteTra.ClassObjektEigenschaft = Nothing
        Dim zielEigenschaftsName As String
        Dim abgleichFeld As Boolean
        Dim typ As feldTyp
        Dim zielWert As Object = Nothing
        Dim zielWertTyp As ModulDatentypen.dbFeldTyp = Nothing
        Dim kodierungen As String
        Try
            zielEigenschaftsName = nzStr(zuordnung.getPara(actFeld, "ZielEigenschaft", ModulDatentypen.dbFeldTyp.typText, ""))
            idZielObjekt = nzStr(zuordnung.getPara(actFeld, "ZielObjekt", ModulDatentypen.dbFeldTyp.typText, ""))
            ' A forced target overrides the stored one; if a different target was stored, the
            ' property name is dropped. Example: stored "B", forced "A" gives target A with no
            ' property, while an empty stored target keeps the property name and still becomes A.
            If nurIDZielObjekt <> "" Then
                If idZielObjekt <> "" And idZielObjekt <> nurIDZielObjekt Then
                    zielEigenschaftsName = ""
                End If
                idZielObjekt = nurIDZielObjekt
            End If
            zielDef = applikation.getObjektDefinition(idZielObjekt, True)
            ' The address-only filter applies only to non-developers and only when a target
            ' definition was found.
            If Not zielDef Is Nothing AndAlso Not applikation.actBenutzerIsEntwickler Then
                If nurAdressdaten Then
                    Dim adressenDef As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektAdressen, True)
                    If Not zielDef.istAbleitung(adressenDef) Then
                        Exit Sub
                    End If
                End If
            End If
            ' A missing "Typ" parameter falls back to standard (1).
            typ = CType(zuordnung.getPara(actFeld, "Typ", ModulDatentypen.dbFeldTyp.typGanzeZahl, feldTyp.standard), feldTyp)
            If Not zielDef Is Nothing Then
                zielEigenschaft = zielDef.findEigenschaft(zielEigenschaftsName, True)
                If Not zielEigenschaft Is Nothing Then
                    If Not nichtErlaubteEigenschaften Is Nothing Then
                        ' An excluded property is handled as if none were mapped, so zielWertTyp
                        ' keeps its default below.
                        If nichtErlaubteEigenschaften.Contains(zielEigenschaft.actGebundenAn) Then zielEigenschaft = Nothing
                    End If
                End If
            End If
            ' Formula values are always read as text; otherwise the target property's database
            ' type decides how ZielWert is read.
            If typ = feldTyp.formel Then
                zielWertTyp = ModulDatentypen.dbFeldTyp.typText
            ElseIf Not zielEigenschaft Is Nothing Then
                zielWertTyp = zielEigenschaft.actDatentypDb
            End If
            abgleichFeld = CBool(zuordnung.getPara(actFeld, "AbgleichFeld", ModulDatentypen.dbFeldTyp.typJaNein, False))
            ' Only non-standard mappings read a fixed value; standard ones take their value from
            ' the source column.
            If typ <> feldTyp.standard Then
                zielWert = zuordnung.getPara(actFeld, "ZielWert", zielWertTyp, "")
            End If
            ' Fields are assigned only after all reads succeeded, so an exception during reading
            ' leaves the old settings in place; actZielEigenschaft must be set before
            ' setKodierungen, which converts targets with its user data type.
            actZielDefinition = zielDef
            actZielEigenschaft = zielEigenschaft
            actAbgleichFeld = abgleichFeld
            actTyp = typ
            actZielWert = zielWert
            kodierungen = nzStr(zuordnung.getPara(actFeld, "Kodierungen", ModulDatentypen.dbFeldTyp.typText, ""))
            ' setKodierungen merges into the existing collection instead of replacing it.
            setKodierungen(kodierungen)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes the six parameters under actFeld and returns True only if every write succeeds; the
    ''' first failing write stops the sequence, and writes done before it stay in place.
    ''' </summary>
    Friend Function speichern(zuordnung As ClassParameter) As Boolean
        Dim result As Boolean = False
        Dim idZielObjekt As String = ""
        Dim zielEigenschaftsName As String
        Dim zielEigenschaft As ClassObjektEigenschaft = Nothing
        Dim zielWertTyp As dbFeldTyp = Nothing
        Dim zielWert As Object
        Dim strKodierungen As String
        Dim elemente As Object
        Dim kodierung As ClassKodierung
        strKodierungen = ""
        Try
            idZielObjekt = ""
            zielEigenschaftsName = ""
            If Not actZielDefinition Is Nothing Then idZielObjekt = actZielDefinition.actIDObjekt
            If Not actZielEigenschaft Is Nothing Then
                zielWertTyp = actZielEigenschaft.actDatentypDb
                zielEigenschaftsName = actZielEigenschaft.actGebundenAn
            End If
            ' Standard mappings store Nothing as the fixed value, and formulas are stored as text,
            ' matching how init reads them back.
            If actTyp = feldTyp.standard Then
                zielWert = Nothing
            Else
                zielWert = actZielWert
                If actTyp = feldTyp.formel Then
                    zielWertTyp = ModulDatentypen.dbFeldTyp.typText
                End If
            End If
            If Not zuordnung.setPara(actFeld, "ZielObjekt", dbFeldTyp.typText, idZielObjekt) Then GoTo speichernExit
            If Not zuordnung.setPara(actFeld, "ZielEigenschaft", dbFeldTyp.typText, zielEigenschaftsName) Then GoTo speichernExit
            If Not zuordnung.setPara(actFeld, "AbgleichFeld", dbFeldTyp.typJaNein, actAbgleichFeld) Then GoTo speichernExit
            If Not zuordnung.setPara(actFeld, "Typ", dbFeldTyp.typGanzeZahl, actTyp) Then GoTo speichernExit
            If Not zuordnung.setPara(actFeld, "ZielWert", zielWertTyp, zielWert) Then GoTo speichernExit
            ' Serializes each coding as source, ">", target, joined by ";". Example: M→1 and F→2
            ' give "M>1;F>2".
            For Each elemente In actKodierungen
                kodierung = elemente
                If strKodierungen <> "" Then strKodierungen = strKodierungen & ";"
                strKodierungen = strKodierungen & nzStr(kodierung.actQuellKodierung) & ">" & nzStr(kodierung.actZielKodierung)
            Next
            If Not zuordnung.setPara(actFeld, "Kodierungen", dbFeldTyp.typText, strKodierungen) Then GoTo speichernExit
            result = True
speichernExit:
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Only standard mappings are seeded; each distinct non-null column value becomes a coding with
    ''' no target, and addKodierung skips values that already have a coding, so existing targets
    ''' survive.
    ''' </summary>
    Public Sub initKodierungen()
        Dim sSQL As String
        Dim rst As ClassRecordset = Nothing
        Dim zeile As Integer
        Dim zielWert As Object
        Dim kodierung As ClassKodierung
        Try
            Select Case actTyp
                Case feldTyp.standard
                    ' Closing brackets in the column and table names are doubled so the
                    ' bracket-quoted identifiers stay intact.
                    sSQL = "SELECT DISTINCT [" & Replace(actFeld, "]", "]]") & "] FROM [" & Replace(actImportSchema.actTabelle, "]", "]]") & "] ORDER BY [" & Replace(actFeld, "]", "]]") & "]"
                    rst = actImportSchema.actDb.createRst(sSQL, False)
                    ' The jump still runs the Finally block, so the recordset is closed on this
                    ' path too.
                    If Not rst.open Then GoTo initkodierungenexit
                    For zeile = 1 To rst.count
                        zielWert = rst.getRow(zeile).getValue(actFeld)
                        If Not zielWert Is Nothing Then
                            ' String values are trimmed so their keys match the trimmed lookup in
                            ' getZielKodierung.
                            If zielWert.GetType Is GetType(String) Then
                                zielWert = Trim(nzStr(zielWert))
                            End If
                            kodierung = New ClassKodierung(zielWert, Nothing)
                            Me.addKodierung(kodierung)
                        End If
                    Next
            End Select
initkodierungenexit:
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        Finally
            If Not rst Is Nothing Then rst.close()
        End Try
    End Sub
    ''' <summary>
    ''' Parses "source&gt;target;source&gt;target" text into codings. Example: "M&gt;1;F&gt;2"
    ''' splits at ";" into "M&gt;1", whose "&gt;" at position 2 gives source "M" and target "1"; the
    ''' rest "F&gt;2" is parsed on the next pass.
    ''' </summary>
    Friend Sub setKodierungen(kodierungenString As String)
        Dim kodierungStr As String
        Dim pos As Integer
        Dim quelle As Object
        Dim ziel As String
        Dim zielWert As Object = Nothing
        Dim kodierung As ClassKodierung
        Try
            While kodierungenString <> ""
                zielWert = Nothing
                pos = InStr(kodierungenString, ";", CompareMethod.Text)
                ' Without a further ";" the remaining text is the last entry, and emptying it ends
                ' the loop.
                If pos = 0 Then
                    kodierungStr = kodierungenString
                    kodierungenString = ""
                Else
                    kodierungStr = Left(kodierungenString, pos - 1)
                    kodierungenString = Mid(kodierungenString, pos + 1)
                End If
                pos = InStr(kodierungStr, ">", CompareMethod.Text)
                ' An entry without ">" shows a message and stops parsing; entries read before it
                ' are kept.
                If pos = 0 Then
                    aBMsgBox("Ungültiger Kodierungs-Eintrag!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit While
                End If
                quelle = Left(kodierungStr, pos - 1)
                ziel = Mid(kodierungStr, pos + 1)
                ' An empty target leaves zielWert as Nothing, so the coding exists but
                ' getZielKodierung passes the source value through unchanged.
                If ziel <> "" Then
                    ' Without a target property the target stays a string; otherwise it is
                    ' converted to the property's user data type, and a failed conversion stops
                    ' parsing.
                    If actZielEigenschaft Is Nothing Then
                        zielWert = ziel
                    ElseIf Not konvertData(ziel, actZielEigenschaft.actDatentypUser, zielWert) Then
                        aBMsgBox("Konvertierung der Kodierung für '{Info1}' in den Zieldatentyp ist nicht möglich!", nzStr(quelle), "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit While
                    End If
                End If
                ' A source that already has a coding gets its target replaced in place instead of
                ' a new entry.
                If actKodierungen.Contains(nzStr(quelle)) Then
                    kodierung = actKodierungen(nzStr(quelle))
                    kodierung.actZielKodierung = zielWert
                Else
                    kodierung = New ClassKodierung(quelle, zielWert)
                    Me.addKodierung(kodierung)
                End If
            End While
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Duplicate source values are ignored, so the first coding added for a value wins.
    ''' </summary>
    Public Sub addKodierung(kodierung As ClassKodierung)
        Try
            If Not actKodierungen.Contains(nzStr(kodierung.actQuellKodierung)) Then
                actKodierungen.Add(kodierung, nzStr(kodierung.actQuellKodierung))
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Sub resetKodierungen(mitAbfrage As Boolean)
        Try
            If mitAbfrage Then
                ' Answering No keeps the current codings.
                If aBMsgBoxX("Sollen die vorhandenen Kodierungen gelöscht werden?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxResult.Yes, "", "", "", "", False, System.Windows.MessageBoxImage.None, False) = System.Windows.MessageBoxResult.No Then Exit Sub
            End If
            ' A new collection is created, so any collection handed out earlier by getKodierungen
            ' still holds the old codings.
            actKodierungen = New Collection
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Function hatKodierungen() As Boolean
        Dim result As Boolean = False
        Try
            result = (actKodierungen.Count > 0)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the live collection, not a copy; changes made by the caller act directly on this
    ''' mapping.
    ''' </summary>
    Public Function getKodierungen() As Collection
        Dim result As Collection = Nothing
        Try
            result = actKodierungen
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Trims string inputs, then returns the coding's target if one is set, otherwise the trimmed
    ''' input. Example: " M " becomes "M" and maps to "1"; an unknown "X" returns "X".
    ''' </summary>
    Public Function getZielKodierung(quellWert As Object) As Object
        Dim result As Object = Nothing
        Dim kodierung As ClassKodierung
        Try
            If Not quellWert Is Nothing AndAlso quellWert.GetType Is GetType(String) Then quellWert = Trim(nzStr(quellWert))
            result = quellWert
            If actKodierungen.Contains(nzStr(quellWert)) Then
                kodierung = actKodierungen(nzStr(quellWert))
                If Not kodierung.actZielKodierung Is Nothing Then
                    result = kodierung.actZielKodierung
                End If
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' The copy gets its own collection but shares the coding objects and the target definition and
    ''' property with the original; on an exception Nothing is returned.
    ''' </summary>
    Public Function kopie(neuesImportschema As ClassImportSchema) As ClassFeldZuordnung
        Dim result As New ClassFeldZuordnung
        Dim elemente As Object
        Dim kodierung As ClassKodierung
        kopie = Nothing
        Try
            result.actImportSchema = neuesImportschema
            result.actFeld = actFeld
            result.actQuellDatentyp = actQuellDatentyp
            result.actZielDefinition = actZielDefinition
            result.actZielEigenschaft = actZielEigenschaft
            result.actAbgleichFeld = actAbgleichFeld
            result.actTyp = actTyp
            result.actZielWert = actZielWert
            result.actKodierungen = New Collection
            If Not actKodierungen Is Nothing Then
                If actKodierungen.Count > 0 Then
                    For Each elemente In actKodierungen
                        kodierung = elemente
                        result.addKodierung(kodierung)
                    Next
                End If
            End If
            kopie = result
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Reads a setting by string key; unknown keys return Nothing, and "info" is always empty here
    ''' while getInfo supplies the hint text.
    ''' </summary>
    Public Function getValue(feld As String, flagKlartext As Boolean) As Object
        Dim result As Object = Nothing
        Try
            Select Case feld
                Case "sourceField"
                    result = Me.actFeld
                Case "sourceDatatype"
                    result = Me.actQuellDatentyp
                Case "type"
                    ' With flagKlartext the type comes back as display text, otherwise as its enum
                    ' value.
                    If flagKlartext Then
                        result = getTextTyp()
                    Else
                        result = Me.actTyp
                    End If
                Case "IDDestObject"
                    If Not Me.actZielDefinition Is Nothing Then result = Me.actZielDefinition.actIDObjekt
                Case "destPropertyBoundOn"
                    If Not Me.actZielEigenschaft Is Nothing Then result = Me.actZielEigenschaft.actGebundenAn
                Case "searchField"
                    result = Me.actAbgleichFeld
                Case "destValue"
                    result = Me.actZielWert
                Case "info"
                    result = ""
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    Public Function getInfo() As String
        Dim result As String = ""
        Try
            ' Warns only for standard mappings whose target property is a coding or object
            ' property and that have no codings yet.
            If actTyp = feldTyp.standard AndAlso Not actZielEigenschaft Is Nothing AndAlso (actZielEigenschaft.actTyp = eigenschaftTyp.Kodierung Or actZielEigenschaft.actTyp = eigenschaftTyp.Objekt) Then
                If Not hatKodierungen() Then
                    result = "ACHTUNG! Evtl. Kodierung anlegen!"
                End If
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Writes a setting by string key; keys not listed, such as "sourceDatatype", are ignored.
    ''' </summary>
    Public Sub setValue(applikation As dalteVio.ClassApplikation, feld As String, wert As Object)
        Try
            Select Case feld
                Case "sourceField"
                    Me.actFeld = nzStr(wert)
                Case "type"
                    ' A value that CInt cannot convert throws and is reported by the Catch,
                    ' leaving the type unchanged.
                    Me.actTyp = CInt(wert)
                Case "IDDestObject"
                    ' Setting the same object ID again is a no-op; otherwise only the definition
                    ' is replaced, and actZielEigenschaft is left as it was.
                    If Not Me.actZielDefinition Is Nothing Then
                        If Me.actZielDefinition.actIDObjekt = nzStr(wert) Then Exit Sub
                    End If
                    actZielDefinition = applikation.getObjektDefinition(nzStr(wert), True)
                Case "destPropertyBoundOn"
                    If Not Me.actZielEigenschaft Is Nothing Then
                        If Me.actZielEigenschaft.actGebundenAn = nzStr(wert) Then Exit Sub
                    End If
                    ' The property is cleared when no definition is set or the name is empty;
                    ' otherwise it is looked up by bound name on the current definition.
                    If (Me.actZielDefinition Is Nothing) Or nzStr(wert) = "" Then
                        Me.actZielEigenschaft = Nothing
                    Else
                        Me.actZielEigenschaft = Me.actZielDefinition.findEigenschaft(nzStr(wert), True)
                    End If
                Case "searchField"
                    Me.actAbgleichFeld = CBool(wert)
                Case "destValue"
                    actZielWert = wert
                Case "info"
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the German display label for the mapping kind; standard mappings with codings get
    ''' their own label, and an out-of-range type gives an empty string.
    ''' </summary>
    Public Function getTextTyp() As String
        Dim result As String = ""
        Try
            Select Case Me.actTyp
                Case feldTyp.formel
                    result = "Formel"
                Case feldTyp.konstante
                    result = "Konstante"
                Case feldTyp.verweis
                    result = "Verweis"
                Case feldTyp.standard
                    If Me.hatKodierungen Then
                        result = "Standard mit Kodierung"
                    Else
                        result = "Standard"
                    End If
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return result
    End Function
End Class
