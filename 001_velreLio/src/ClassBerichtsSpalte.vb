' Describes one column of a report table that is written into Word. A column is built either by
' parsing a definition text of "Key=value;" pairs or from direct values for standard Word tables.
' After construction, init can derive a missing data type from an object definition, and
' setEigenschaft can bind one object property. getDatentyp and getAusrichtung then read the shared
' actDatentyp and actEigenschaft to give the column's type and paragraph alignment. So init and
' setEigenschaft must run before the getters if their results are to count.
Option Strict Off
Option Explicit On
Option Compare Text

Imports Microsoft.Office.Interop

Public Class ClassBerichtsSpalte

    ''' <summary>
    ''' Bound property whose user data type overrides actDatentyp in getDatentyp; it stays Nothing
    ''' until setEigenschaft is called.
    ''' </summary>
    Private actEigenschaft As elteTra.ClassObjektEigenschaft

    Public actBezeichnung As String             ' "Spaltenbezeichnung" | "Spalte"
    Public actRelation As String                ' Relation
    Public actFeldnamenVorDaten As Boolean      ' FeldnamenVorDaten
    Public actLeereFelderAnzeigen As Boolean    ' LeereFelderAnzeigen
    Public actFelder As Collection              ' Feldname | Felder  
    Public actFett As Boolean                   ' Fett  
    Public actFormel As String                  ' Formel
    Public actSummierbar As Boolean             ' Summierbar
    Public actGesamtSumme As Double = 0
    Public actGruppenSumme As Double = 0
    Public actFormatierung As String            ' Formatierung
    Public actSpaltenNr As Integer              ' Spaltennr
    Public actBildbreite As Integer = 0           ' Bildbreite

    Private actDatentyp As elteTra.ModulDatentypen.dbFeldTyp

    Sub New(ByVal text As String, spaltenNr As Integer)
        'Formatierung: 
        ' Spalte=Artikel name,
        ' Felder=Artikel.verkaufspreisnetto;Artikel.Kostenbrutto,
        ' Datentyp=Prozent  Währung Dezimalzahl    Prozent Datum,
        ' Format="""#""0,00 ""€"; -""#""0,00 ""€""".   dbl Prozent

        Try
            ' Bezeichnung
            actBezeichnung = elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Spalte"))
            ' Without a Spalte entry the constructor leaves number, fields and flags at their
            ' defaults.
            If actBezeichnung = "" Then Exit Sub 'Spalte nicht definiert: keine Spalte definiert.
            actSpaltenNr = spaltenNr

            ' Felder 
            actFelder = elteTra.ModulSonstiges.listeToCollection(elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Felder")), ",", False, elteTra.ModulDatentypen.dbFeldTyp.typText, True)

            ' From here on actFelder holds at least one entry, since a column without fields uses
            ' its own label as its single field.
            If actFelder.Count = 0 Then 'es kommt keine Feldnamen vor - nur Text
                actFelder.Add(actBezeichnung)
            End If
            ' With one field, the keys FeldnamenVorDaten and LeereFelderAnzeigen in the text are
            ' ignored: names are never printed and empty fields are always shown.
            If actFelder.Count = 1 Then 'es kommt keine Feldnamen vor
                actFeldnamenVorDaten = False
                actLeereFelderAnzeigen = True
            Else
                ' The defaults "nein" and "ja" apply only when the key is missing from the text.
                actFeldnamenVorDaten = elteTra.ModulDatentypenSystem.nzBool(getDataFromString(text, "FeldnamenVorDaten", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, "nein"))
                actLeereFelderAnzeigen = elteTra.ModulDatentypenSystem.nzBool(getDataFromString(text, "LeereFelderAnzeigen", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, "ja"))
            End If
            ' Commas in the label become line breaks, e.g. "Artikel,name" gives a two-line header.
            If InStr(actBezeichnung, ",") > 0 Then 'Text umsetzen
                actBezeichnung = elteTra.ModulString.textErsetzen(actBezeichnung, ",", vbCrLf, CompareMethod.Text)
            End If

            actRelation = elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Relation"))
            actFormel = elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Formel"))
            actFett = getDataFromString(text, "Fett", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, "")
            ' Summing is allowed only for single-field columns, e.g. Summe=ja with Felder=a,b
            ' still gives False.
            actSummierbar = CBool(getDataFromString(text, "Summe", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, "")) And actFelder.Count = 1

            ' init only tries to derive a type while actDatentyp is still typUnbekannt, so a type
            ' given here takes precedence over one from the definition.
            actDatentyp = elteTra.ModulDatentypen.getTypFromName(elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Datentyp"))) 'Datentyp Usereingabe (überschreibbar mit Mapping)
            actFormatierung = elteTra.ModulDatentypenSystem.nzStr(getDataFromString(text, "Format"))      'Formatierung
            actBildbreite = elteTra.ModulDatentypenSystem.nzInt(getDataFromString(text, "Bildbreite", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, ""))

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' In this variant fields are split at ";" and "/" in the label marks a line break.
    ''' LeereFelderAnzeigen, Formatierung and Bildbreite keep their defaults.
    ''' </summary>
    Sub New(ByVal bezeichnung As String, felder As String, fett As Boolean, summierbar As Boolean, datentyp As elteTra.ModulDatentypen.dbFeldTyp, feldnamenVorDaten As Boolean, spaltenNr As Integer)
        'für Word-Standardtabellen.
        Try
            actBezeichnung = bezeichnung
            If actBezeichnung = "" Then Exit Sub 'Spalte nicht definiert: keine Spalte definiert.
            actSpaltenNr = spaltenNr

            actFelder = elteTra.ModulSonstiges.listeToCollection(felder, ";", False, elteTra.ModulDatentypen.dbFeldTyp.typText, True)

            If actFelder.Count = 0 Then 'es kommt keine Feldnamen vor - nur Text
                actFelder.Add(actBezeichnung)
            End If

            If actFelder.Count = 1 Then 'es kommt keine Feldnamen vor
                actFeldnamenVorDaten = False
            Else
                actFeldnamenVorDaten = feldnamenVorDaten
            End If
            If InStr(actBezeichnung, "/") > 0 Then 'Text umsetzen /Enterzeichen
                actBezeichnung = elteTra.ModulString.textErsetzen(actBezeichnung, "/", vbCrLf, CompareMethod.Text)
            End If

            actFett = fett
            actSummierbar = summierbar

            actDatentyp = datentyp
            actRelation = ""
            actFormel = ""

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the converted value of the key, the converted standardwert if the key is absent, or
    ''' Nothing if stringToData fails. A value ends at the next ";", so it cannot contain one.
    ''' Example: for "Spalte=Preis;Fett=ja" and suchFeld "Fett", InStr gives 14, adding 5 gives 19,
    ''' no ";" follows, so Mid returns "ja".
    ''' </summary>
    Private Function getDataFromString(text As String, suchFeld As String, Optional datentyp As elteTra.ModulDatentypen.dbFeldTyp = elteTra.ModulDatentypen.dbFeldTyp.typText, Optional standardwert As String = "") As Object
        Dim b As String = ""
        Dim x As Object = Nothing
        getDataFromString = Nothing

        Try

            Dim po2 As Integer = 0
            ' Under Option Compare Text this search ignores case, so "fett=" also matches.
            Dim po1 As Integer = InStr(text, suchFeld & "=")

            If po1 = 0 Then
                b = standardwert
            Else
                po1 += suchFeld.Length + 1
                po2 = InStr(po1, text, ";")
                If po2 > 0 Then
                    b = Trim(Mid(text, po1, po2 - po1))
                Else
                    b = Trim(Mid(text, po1)) 'letztes Feld
                End If
            End If

            If elteTra.ModulDatentypen.stringToData(b, datentyp, x) Then
                getDataFromString = x
            End If


        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Function getDatentyp() As elteTra.ModulDatentypen.dbFeldTyp

        getDatentyp = elteTra.ModulDatentypen.dbFeldTyp.typText
        Try
            ' A column with neither a bound property nor a known type falls back to typText.
            If actEigenschaft Is Nothing AndAlso actDatentyp = elteTra.ModulDatentypen.dbFeldTyp.typUnbekannt Then Exit Function
            If actEigenschaft Is Nothing Then
                getDatentyp = actDatentyp
            Else
                getDatentyp = actEigenschaft.actDatentypUser
            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Text, and any column bound to a property of kind Relation or Eigenschaft, stays
    ''' left-aligned. Whole and decimal numbers are right-aligned, and dates and times are centred.
    ''' </summary>
    Function getAusrichtung() As Word.WdParagraphAlignment
        getAusrichtung = Word.WdParagraphAlignment.wdAlignParagraphLeft 'standard
        Try
            Dim d = getDatentyp()
            If Not actEigenschaft Is Nothing Then
                If actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Relation OrElse actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Eigenschaft Then Exit Function 'Abbruch
            End If
            Select Case d
                Case elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulDatentypen.dbFeldTyp.typDezimalzahl, elteTra.ModulDatentypen.dbFeldTyp.typDezimalzahl
                    getAusrichtung = Word.WdParagraphAlignment.wdAlignParagraphRight
                Case elteTra.ModulDatentypen.dbFeldTyp.typDatum, elteTra.ModulDatentypen.dbFeldTyp.typUhrzeit
                    getAusrichtung = Word.WdParagraphAlignment.wdAlignParagraphCenter
            End Select
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Only the first property is kept, and only single-field columns accept one, because
    ''' multi-field columns have no single type.
    ''' </summary>
    Public Sub setEigenschaft(eigenschaft As elteTra.ClassObjektEigenschaft)
        Try
            If Not actEigenschaft Is Nothing Or actFelder.Count > 1 Then Exit Sub
            actEigenschaft = eigenschaft

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Derives the type from the property each field name resolves to in def. If all found
    ''' properties agree, that type is used, and if none is found the type stays typUnbekannt.
    ''' Conflicting types give typText, e.g. fields typed typDezimalzahl and typDatum.
    ''' </summary>
    Public Sub init(def As elteTra.ClassObjektDefinition)

        Dim f As String, dt As elteTra.ModulDatentypen.dbFeldTyp = elteTra.ModulDatentypen.dbFeldTyp.typUnbekannt, o As elteTra.ClassObjektEigenschaft
        Try
            If actDatentyp <> elteTra.ModulDatentypen.dbFeldTyp.typUnbekannt Then Exit Sub
            If actFelder.Count = 0 Then Exit Sub

            For Each f In actFelder
                o = def.findEigenschaftPlatzhalter(f)

                If Not o Is Nothing Then
                    ' Once a conflict is found the loop stops, since the result cannot change back
                    ' from typText.
                    If dt <> elteTra.ModulDatentypen.dbFeldTyp.typUnbekannt And dt <> o.actDatentypUser Then
                        dt = elteTra.ModulDatentypen.dbFeldTyp.typText
                        Exit For
                    End If
                    dt = o.actDatentypUser
                End If
            Next

            actDatentyp = dt

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try


    End Sub
End Class
