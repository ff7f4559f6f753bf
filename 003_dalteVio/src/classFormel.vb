' Represents one commission formula, either a typed value bound to a record field or a free
' expression, and turns it into a yearly commission calculation. Two constructors fill it: one
' from a definition record, the other from explicit type, field and value strings. Both store -1
' in actWert to mark a missing numeric value. calcProvBetragJahr first validates the formula and
' then determines the base value from an alternative value, a record field, the net annual premium
' or the fixed amount. It builds a ClassBerechnung for the formula type and scales it to a year
' according to actBetragZeitraum. Failures are reported through the ByRef problem text, and
' Nothing is returned.
Option Compare Text
Imports System.Math
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports dalteVio.ModulProvision
Imports elteTra.ModulDatentypenSystem
Public Class ClassFormel
    Public actTyp As typFormel
    Public actGebundenAn As String
    Public actWert As Double
    Public actFormel As String
    Public actBetragZeitraum As typZeitraum

    Public Sub New(zeile As ClassObjektRecord)
        Try
            ' Types not listed in the Select below leave actWert at 0 and actFormel at Nothing.
            actTyp = CType(zeile.getValue("FormelTyp"), typFormel)
            actGebundenAn = nzStr(zeile.getValue("FormelFeldGebundenAn"))
            Dim wert As String = nzStr(zeile.getValue("FormelWert"))

            If zeile.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturProvisionsDefinitionAbschluss Then
                ' Bei der Pauschale-Definition dient das Feld "Betrag" statt "BetragZeitraum" zur Definition des Bezugszeitraums
                actBetragZeitraum = typZeitraum.Jahr
            Else
                actBetragZeitraum = CType(zeile.getValue("BetragZeitraum"), typZeitraum)
                ' An empty BetragZeitraum (nichts) is treated as a yearly amount, so no scaling
                ' happens later.
                If actBetragZeitraum = typZeitraum.nichts Then
                    actBetragZeitraum = typZeitraum.Jahr
                End If
            End If

            Select Case actTyp
                Case typFormel.prozent, typFormel.promille, typFormel.betrag, _
                    typFormel.monatsbeiträge, typFormel.prozentAgentur
                    ' -1 marks "no value". calcProvBetragJahr rejects a formula whose actWert is
                    ' -1 and whose expression is empty, so a stored value of -1 is rejected the
                    ' same way. CDbl follows the current culture and throws on non-numeric text;
                    ' the Catch then also sets -1.
                    If wert = "" Then
                        actWert = -1
                    Else
                        actWert = CDbl(wert)
                    End If
                    actFormel = ""
                Case typFormel.formel
                    actFormel = wert
                    actWert = -1
            End Select

        Catch ex As Exception
            actWert = -1
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a formula from separate type, field and value strings. Unlike the record constructor,
    ''' it also accepts prozentVermittler, and it always assumes a yearly reference period.
    ''' </summary>
    Public Sub New(typ As typFormel, feld As String, wertStr As String)
        Try
            actTyp = typ
            Select Case actTyp
                Case typFormel.prozent, typFormel.promille, typFormel.betrag, _
                    typFormel.monatsbeiträge, typFormel.prozentAgentur, typFormel.prozentVermittler
                    If wertStr = "" Then
                        actWert = -1
                    Else
                        actWert = CDbl(wertStr)
                    End If
                    actFormel = ""
                Case typFormel.formel
                    actFormel = wertStr
                    actWert = -1
            End Select

            actGebundenAn = feld
            actBetragZeitraum = typZeitraum.Jahr  ' Default
        Catch ex As Exception
            actWert = -1
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a ClassBerechnung holding the yearly commission. When a check fails or an exception
    ''' occurs, it returns Nothing with problem set instead. problemZusatz is appended to every
    ''' message to carry the caller's context.
    ''' </summary>
    Public Function calcProvBetragJahr(ByVal zw As typZahlungsweise, ByVal record As ClassObjektRecord, _
        ByRef problem As String, _
        Optional ByVal alternativerBezugWert As Double = 0, _
        Optional ByVal infoBezugWert As String = "", _
        Optional ByVal problemZusatz As String = "", _
        Optional ByVal aktuelleFälligkeit As DateTime? = Nothing) As ClassBerechnung

        Dim provBetrag_ As Object = Nothing
        Dim eigenschaftGebundenAn As ClassObjektEigenschaft = Nothing
        Dim gebundenAnValue As Object
        Dim berechnung As ClassBerechnung = Nothing


        Try

            Dim bezugWert As Double = 0 ' vorbelegt mit alternativerBezugWert. Wenn Feldreferenz, wird zusätzlich über Record ausgewertet
            ' alternativerBezugWert wird bsp. benötigt, wenn der BezugWert aus der Vorversicherung stammt

            If (alternativerBezugWert <> 0) And (actTyp = typFormel.formel) Then
                problem = "Formel zur Bestimmung einer alten Provision nicht erlaubt" & problemZusatz
                Exit Try
            End If

            If actTyp = typFormel.prozentAgentur Then
                problem = "Prozente von Agentur hier nicht erlaubt" & problemZusatz
                Exit Try
            End If

            ' Because Nothing equals an empty string, a formula-typed record without an expression
            ' also ends here.
            If (actWert = -1) And (actFormel = "") Then
                problem = "Kein Formelwert vorhanden" & problemZusatz
                Exit Try
            End If

            ' A nonzero alternative base replaces the field lookup for every type. For betrag it
            ' then stands in for the fixed amount itself.
            If alternativerBezugWert <> 0 Then
                ' hat Vorrang, insb. Bei Provision von alter Provision
                bezugWert = alternativerBezugWert
            Else
                Select Case actTyp
                    Case typFormel.prozent, typFormel.promille
                        If actGebundenAn = "" Then
                            problem = "Fehlende Feldangabe bei Provisions-Definition" & problemZusatz
                            Exit Try
                        End If
                        ' The bound field is resolved by placeholder name against the record's
                        ' definition. A non-numeric value leaves the base at 0 instead of failing.
                        eigenschaftGebundenAn = record.actDefinition.findEigenschaftPlatzhalter(actGebundenAn)
                        If eigenschaftGebundenAn Is Nothing Then
                            problem = "Ungültige Feldangabe bei Provisions-Definition" & problemZusatz
                            Exit Try
                        End If
                        gebundenAnValue = record.getValue(eigenschaftGebundenAn)
                        ' ggf. nicht ON 512 beachten, neu ohne X100
                        If (IsNumeric(gebundenAnValue)) Then
                            bezugWert = nzDbl(gebundenAnValue)
                        End If
                        infoBezugWert = eigenschaftGebundenAn.actBezeichnung
                    ' The base is the net annual premium; actWert and 12 are passed to mulDiv, so
                    ' the result is expressed as actWert monthly premiums.
                    Case typFormel.monatsbeiträge
                        bezugWert = nzDbl(record.getValue("nettojahresbeitrag"))
                        infoBezugWert = "Netto-Jahresbeitrag"
                    Case typFormel.betrag
                        ' For a fixed amount the value itself is the base, and the ClassBerechnung
                        ' built below adds no further step.
                        bezugWert = actWert
                        infoBezugWert = "EUR"
                End Select
            End If

            Select Case actTyp
                Case typFormel.monatsbeiträge
                    berechnung = New ClassBerechnung(bezugWert, "Provision nach Monatsbeiträgen", infoBezugWert)
                    berechnung.mulDiv(actWert, 12, actWert & " Monatsbeiträge")
                Case typFormel.prozent
                    berechnung = New ClassBerechnung(bezugWert, "Provision nach %", infoBezugWert)
                    berechnung.calcProzente(actWert, CStr(actWert) & "%")
                Case typFormel.promille
                    berechnung = New ClassBerechnung(bezugWert, "Provision nach ‰", infoBezugWert)
                    berechnung.calcPromille(actWert, CStr(actWert) & "‰")
                Case typFormel.betrag
                    berechnung = New ClassBerechnung(bezugWert, "Feste Provision", infoBezugWert)
                Case typFormel.formel
                    ' [AktuelleFälligkeit] is replaced by the due date as an SQL date constant
                    ' before the generic placeholder pass. It is the only placeholder filled from
                    ' a parameter rather than from the record.
                    Dim formel As String = textErsetzen(actFormel, "[AktuelleFälligkeit]", _
                                                        objToSqlConst(aktuelleFälligkeit, dbFeldTyp.typDatum), _
                                                        CompareMethod.Text)
                    ' Expressions that still use Minimum or Risikodaten are refused; the text
                    ' comparison finds them in any letter case.
                    If InStr(formel, "Minimum", CompareMethod.Text) <> 0 _
                        Or InStr(formel, "Risikodaten", CompareMethod.Text) <> 0 Then
                        problem = "Die Funktionen 'Minimum' und 'Risikodaten' werden in der Formel nicht mehr unterstützt" & problemZusatz
                        Exit Try
                    End If
                    ' A message already set by provPlatzhalterErsetzen is kept; a generic one is
                    ' supplied only when it left problem empty.
                    If Not provPlatzhalterErsetzen(record, formel, problem) Then
                        If problem = "" Then
                            problem = "Problem bei der Ersetzung der Formel-Platzhalter"
                        End If
                        problem = problem & problemZusatz
                        Exit Try
                    End If

                    ' The evaluated result arrives in provBetrag_ and is converted with nzDbl, and
                    ' the substituted expression becomes the info text.
                    If Not ModulPlatzhalter.eval(record.actApplikation, formel, provBetrag_) Then
                        problem = "Fehler bei der Auswertung der Formel" & problemZusatz
                        Exit Try
                    End If

                    berechnung = New ClassBerechnung(nzDbl(provBetrag_), "Provisions-Formel", formel)
            End Select

            ' Scales the result to a year. Monat passes 12 to mul, so a monthly 50 becomes 600. ZW
            ' passes the zw value only when it is above jährlich. Jahr leaves the result
            ' unchanged.
            Select Case actBetragZeitraum
                Case typZeitraum.Monat
                    berechnung.mul(12, "Auf Jahr hochrechnen")
                Case typZeitraum.ZW
                    If zw > typZahlungsweise.jährlich Then
                        berechnung.mul(zw, "Provision nach ZW auf Jahr hochrechnen")
                    End If
                Case typZeitraum.Jahr
                    ' nichts
            End Select

            calcProvBetragJahr = berechnung

        Catch ex As Exception
            ' Exceptions, for example from record lookups or evaluation, become the problem text,
            ' and the function then returns Nothing.
            problem = ex.Message & problemZusatz
            showError(ex)
        End Try
    End Function

End Class
