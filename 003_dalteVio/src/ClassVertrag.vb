' Wraps one contract record for commission calculation: the constructor stores the record, and
' update copies its columns into fields, deriving the term in months and, for Austrian
' applications only, the old expiry date. The date getters combine contract begin, end,
' cancellation and commission dates into the periods the commission uses, and checkVertrag reports
' missing master data. calcAgenturJProvGesamt builds an agency commission from the contract-level
' formula plus one sub-calculation per matching current risk row, or hands over to
' calcKonvertierung after a premium change. Every method catches exceptions, passes them to
' showError and returns its default value. Option Compare Text makes string comparisons in this
' class case-insensitive, including status texts and tariff values.
Option Compare Text

Imports elteTra

Public Class ClassVertrag

    ''' <summary>
    ''' Negative values mark states outside a running contract, such as offer, application,
    ''' termination and archive; positive values mark running or suspended states.
    ''' getEchterVertragsAblauf gives an end date only for ablauf, kündigung, storniert and
    ''' beitragsfrei.
    ''' </summary>
    Public Enum typVertragsstatus
        archiv = -6
        untervertrag = -5        'Als Status für Untervertrag
        kündigung = -4
        angebot = -3
        antrag = -2
        fremdvertrag = -1
        lebend = 1
        lebendKurzfristigUnterjährig = 2
        ruhendAnwartschaft = 3
        storniert = 4
        ruhendBeitragsfrei = 5
        beitragsfrei = 6
        beitragsfreiDurchLeistung = 7
        beitragsstundung = 8
        sonstiges = 9
        ablauf = -11        'Ausgliederung aus der Kündigung, um Fehler zu vermeiden
    End Enum

    ''' <summary>
    ''' Leaves actRecord as Nothing, and checkVertrag then returns True with no problem text.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Stores the record before calling update, because update reads every field from actRecord.
    ''' </summary>
    Sub New(ByVal zeileVertrag As ClassObjektRecord)
        Try
            actRecord = zeileVertrag
            update()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads every field from actRecord, so call it again after the record changes. If one
    ''' conversion throws, fields assigned before it keep their new values and later fields keep
    ''' their old ones.
    ''' </summary>
    Public Sub update()
        Try
            actID = nzStr(actRecord.getValue("system_ID"))
            actIDOwner = nzStr(actRecord.getValue("system_IDUserGroupOwner"))
            actIDVermittler = nzStr(actRecord.getValue("IDVermittler"))
            actBeteiligung1 = nzStr(actRecord.getValue("Beteiligung1"))
            actBeteiligung2 = nzStr(actRecord.getValue("Beteiligung2"))
            actSpartenNr = nzStr(actRecord.getValue("SpartenNr"))
            actHauptspartenNr = nzStr(actRecord.getValue("HauptspartenNr"))
            actIDAdresse = nzStr(actRecord.getValue("IDAdresse"))
            actIDAgentur = nzStr(actRecord.getValue("IDAgentur"))
            actIDVU = nzStr(actRecord.getValue("IDVU"))
            actEingereichtÜber = nzStr(actRecord.getValue("IDVUAbrechnung"))        'Für Provision Verteilung
            actVertragsnummer = nzStr(actRecord.getValue("Vertragsnummer"))
            ' Vertragsstatus and Zahlungsweise go through CInt rather than nzInt, so a value that
            ' cannot be converted aborts the rest of update.
            actVertragsstatus = CInt(actRecord.getValue("Vertragsstatus"))

            actZWDefault = CInt(actRecord.getValue("Zahlungsweise"))
            actJahresNettoBeitrag = nzDbl(actRecord.getValue("NettoJahresbeitrag"))
            actGesVersSumme = nzDbl(actRecord.getValue("gesVersSumme"))
            actHauptfälligkeitDefault = nzStr(actRecord.getValue("Hauptfälligkeit"))
            actIDVermittlernummer = nzStr(actRecord.getValue("IDVermittlernr"))
            actArtOption = nzInt(actRecord.getValue("ProvArt"))

            actIDAgenturFormelAP = nzStr(actRecord.getValue("IDAgenturFormelAP"))
            actIDAgenturFormelBP = nzStr(actRecord.getValue("IDAgenturFormelBP"))
            actAbwProvJahrBP = nzDbl(actRecord.getValue("AbwProvJahrBP"))

            actErhöhungsdatum = CType(actRecord.getValue("LetzteÄnderung"), Date?)
            actErhöhungsstatus = nzStr(actRecord.getValue("AFB"))

            actJahresNettobeitragAlt = nzDbl(actRecord.getValue("NettoJahresbeitragAlt"))
            actVertragBeginn = CType(actRecord.getValue("Beginn"), Date?)
            actVertragAblauf = CType(actRecord.getValue("Ablauf"), Date?)
            actStornodatum = CType(actRecord.getValue("Stornodatum"), Date?)
            actProvBeginn = CType(actRecord.getValue("ProvBeginn"), Date?)
            actProvAblauf = CType(actRecord.getValue("ProvAblauf"), Date?)

            'actAblaufAlt = Änderungsdatum, bei einer Beitragsänderung in der Flotte
            If isAustria(actRecord.actApplikation) Then
                actAblaufAlt = CType(actRecord.getValue("Änderungsdatum"), Date?)
            Else
                actAblaufAlt = Nothing
            End If


            Dim lzJahre = nzInt(actRecord.getValue("restLaufzeit"))
            ' A stored remaining term in years wins; for example, 3 gives 36 months. Without it
            ' the term is the number of calendar month boundaries from begin to end, regardless of
            ' the day of the month.
            If lzJahre <> 0 Then
                actLaufzeitMonate = lzJahre * 12
            Else
                If actVertragBeginn.HasValue And actVertragAblauf.HasValue Then
                    ' An end date before the begin date gives a negative month count, which
                    ' checkVertrag reports as "Ungültige Laufzeit".
                    actLaufzeitMonate = CInt(DateDiff("m", actVertragBeginn.Value, actVertragAblauf.Value))
                Else
                    actLaufzeitMonate = 0
                End If
            End If


        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the contract begin, except when both dates exist and the commission begin is later,
    ''' in which case the result stays Nothing. A missing contract begin also gives Nothing.
    ''' </summary>
    Public Function getProvBeginnAP() As Date?
        getProvBeginnAP = Nothing
        Try
            If actVertragBeginn.HasValue AndAlso actProvBeginn.HasValue AndAlso actProvBeginn.Value > actVertragBeginn.Value Then
            Else
                getProvBeginnAP = actVertragBeginn
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Finds the real end of the contract from its status: expiry date for ablauf and kündigung;
    ''' cancellation date for storniert, falling back to the expiry date; cancellation date only for
    ''' beitragsfrei. Every other status returns Nothing, meaning no end.
    ''' </summary>
    Public Function getEchterVertragsAblauf() As Date?
        getEchterVertragsAblauf = Nothing
        Try
            Select Case actVertragsstatus
                Case typVertragsstatus.ablauf, typVertragsstatus.kündigung
                    getEchterVertragsAblauf = actVertragAblauf
                Case typVertragsstatus.storniert
                    If actStornodatum.HasValue Then
                        getEchterVertragsAblauf = actStornodatum
                    Else
                        getEchterVertragsAblauf = actVertragAblauf
                    End If
                Case typVertragsstatus.beitragsfrei
                    getEchterVertragsAblauf = actStornodatum
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The commission begin wins. Otherwise the contract begin is shifted by abMonat - 1 months, so
    ''' abMonat 1 gives the begin itself and abMonat 13 gives the same day twelve months later.
    ''' </summary>
    Public Function getProvBeginnBP(ByVal abMonat As Integer) As Date?
        getProvBeginnBP = Nothing
        Try
            If actProvBeginn.HasValue Then
                getProvBeginnBP = actProvBeginn
            Else
                If actVertragBeginn.HasValue Then
                    getProvBeginnBP = actVertragBeginn.Value.AddMonths(abMonat - 1)
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload with abMonat = 1: the commission begin if set, otherwise the contract
    ''' begin.
    ''' </summary>
    Public Function getProvBeginnBP() As Date?
        getProvBeginnBP = Nothing
        Try
            If actProvBeginn.HasValue Then
                getProvBeginnBP = actProvBeginn
            Else
                If actVertragBeginn.HasValue Then
                    getProvBeginnBP = actVertragBeginn
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the earlier of the commission expiry and the real contract end, or whichever one
    ''' exists. For example, a cancelled contract whose cancellation date lies before the commission
    ''' expiry returns the cancellation date; equal dates return the real end.
    ''' </summary>
    Public Function getProvAblaufBP() As Date?
        getProvAblaufBP = Nothing
        Try
            Dim echterVertragsAblauf = getEchterVertragsAblauf()
            If actProvAblauf.HasValue Then
                If Not echterVertragsAblauf.HasValue OrElse echterVertragsAblauf.Value > actProvAblauf.Value Then
                    getProvAblaufBP = actProvAblauf
                Else
                    getProvAblaufBP = echterVertragsAblauf
                End If
            Else
                getProvAblaufBP = echterVertragsAblauf
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Each check overwrites problem, so only the last failing check in this order is reported; a
    ''' missing agency hides every earlier finding. An exception leaves the result False.
    ''' </summary>
    Public Function checkVertrag(ByRef problem As String) As Boolean
        checkVertrag = False
        Try
            problem = ""
            If actRecord Is Nothing Then
                checkVertrag = True
                Exit Function
            End If

            If actLaufzeitMonate < 0 Then problem = "Ungültige Laufzeit"
            If actHauptfälligkeitDefault = "" Then
                problem = "Keine Hauptfälligkeit angegeben"
            Else
                Dim Monat As Integer = getFälligMonat(actHauptfälligkeitDefault)
                Dim Tag As Integer = getFälligTag(actHauptfälligkeitDefault)
                ' The day may be up to 31 for any month, so only ranges are checked, not real
                ' calendar dates.
                If checkFormatHauptfälligkeit(actHauptfälligkeitDefault) = False OrElse (Monat < 1 Or Monat > 12 Or Tag < 1 Or Tag > 31) Then
                    problem = "Ungültige Hauptfälligkeit"
                End If
            End If
            ' wieVertragBP counts as no payment mode, because the contract itself must supply one.
            If actZWDefault = typZahlungsweise.wieVertragBP Then problem = "Keine Zahlungsweise angegeben"
            If actVertragBeginn.HasValue = False Then problem = "Kein Vertragsbeginn angegeben"
            If actSpartenNr = "" Then problem = "Keine Sparte angegeben"
            If actHauptspartenNr = "" Then problem = "Keine Hauptsparte angegeben"

            If actVertragsnummer = "" Then
                ' An application without a number still fails the check, but it is reported as
                ' "Antrag" rather than as a missing number.
                If actVertragsstatus = ClassVertrag.typVertragsstatus.antrag Then
                    problem = "Antrag"
                Else
                    problem = "Keine Vertragsnummer angegeben"
                End If
            End If

            If actIDVU = "" Then problem = "Keine Gesellschaft angegeben"
            If actIDAgentur = "" Then problem = "Keine Agentur angegeben"
            checkVertrag = (problem = "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing whenever a record load or any formula call returns Nothing, even if
    ''' sub-calculations were already added. Only a full run reaches the assignment at the end;
    ''' problem may carry the reason.
    ''' </summary>
    Public Function calcAgenturJProvGesamt(ByVal agenturFormel As ClassAgenturFormel, _
                                            ByRef problem As String, vonZeitraum As Date) As ClassHauptberechnung
        calcAgenturJProvGesamt = Nothing
        Dim meineProvision As ClassHauptberechnung = Nothing
        Try
            Dim defFormelZeile As ClassObjektDefinition
            Dim recsetFormelZeile As ClassObjektRecordset

            Dim zeileSpalteVersRisiko As ClassRisikoFormel
            Dim where As String
            Dim meineApplikation As ClassApplikation = actRecord.actApplikation

            Dim zw As typZahlungsweise
            Dim recsetContractRisk As ClassObjektRecordset
            Dim filterMatchTest As Boolean
            Dim istAustria = isAustria(meineApplikation)
            defFormelZeile = meineApplikation.getObjektDefinition(ModulProvision.IDObjektRisikoProvisionsDefinition, True)
            ' AP is always calculated as a one-off amount. BP uses the contract's payment mode,
            ' and a non-zero deviating annual BP amount is returned directly, skipping formulas,
            ' conversion and risks.
            If agenturFormel.actArt = typProvisionsArt.AP Then
                zw = typZahlungsweise.Einmalbetrag
            Else
                zw = actZWDefault
                If actAbwProvJahrBP <> 0 Then
                    calcAgenturJProvGesamt = New ClassHauptberechnung(actAbwProvJahrBP, "BP-Provision", "Abweichender Betrag")
                    Exit Function
                End If
            End If

            Dim konvertieren = False
            ' Conversion applies only to Austrian contracts with an old expiry date and a non-zero
            ' old premium, for periods starting before that old expiry. For AP it also needs a
            ' liability period other than empty or "0", because calcKonvertierung converts that
            ' period to months.
            If istAustria And actAblaufAlt.HasValue And actJahresNettobeitragAlt <> 0 Then
                If vonZeitraum < actAblaufAlt.Value Then
                    If agenturFormel.actArt = typProvisionsArt.AP Then
                        If agenturFormel.actStornohaftungszeit <> "" And agenturFormel.actStornohaftungszeit <> "0" Then
                            konvertieren = True
                        End If
                    Else
                        konvertieren = True

                    End If
                End If
            End If
            If konvertieren Then
                calcAgenturJProvGesamt = calcKonvertierung(agenturFormel, problem, zw, vonZeitraum)
                Exit Function
            End If


            ' The contract-level formula runs on the contract record and becomes the root of the
            ' result; risk amounts are added below it.
            Dim einzelBetrag = agenturFormel.actFormel.calcProvBetragJahr(zw, actRecord, problem, 0, "", " (Agentur-Provision)", vonZeitraum)
            If einzelBetrag Is Nothing Then Exit Function
            meineProvision = New ClassHauptberechnung(einzelBetrag)

            ' Doubling apostrophes keeps an ID that contains a quote from ending the SQL literal
            ' early. The same is done for the contract ID below.
            where = "IDFormel='" & Replace(agenturFormel.actID, "'", "''") & "'"
            recsetFormelZeile = meineApplikation.loadRecords(defFormelZeile, "*", where)
            If recsetFormelZeile Is Nothing Then Exit Function
            For Each zeilerealFormel In recsetFormelZeile
                zeileSpalteVersRisiko = New ClassRisikoFormel(meineApplikation, zeilerealFormel, agenturFormel)

                ' Formula lines without a risk definition are skipped. For the others, only
                ' current risk rows of this contract are loaded, those whose Historie is NULL.
                If zeileSpalteVersRisiko.actDef Is Nothing = False Then
                    where = "Historie IS NULL AND IDVertrag='" & Replace(actID, "'", "''") & "'"
                    recsetContractRisk = meineApplikation.loadRecords(zeileSpalteVersRisiko.actDef, "*", where)
                    If recsetContractRisk Is Nothing Then Exit Function

                    If recsetContractRisk.Count > 0 Then
                        ' A tariff field missing from the risk definition stops the whole
                        ' calculation, not just this line, so that no risk is silently left out.
                        If zeileSpalteVersRisiko.actTarifFeld <> "" AndAlso zeileSpalteVersRisiko.actDef.findEigenschaftPlatzhalter(zeileSpalteVersRisiko.actTarifFeld) Is Nothing Then
                            problem = "Ungültiges Tariffeld (" & zeileSpalteVersRisiko.actDef.actBezeichnung & ")"
                            Exit Function
                        End If

                        For Each zeileRealRisk In recsetContractRisk
                            filterMatchTest = True
                            ' With a tariff field, a risk row counts only if its tariff value
                            ' equals the line's tariff data, compared case-insensitively. Without
                            ' one, every current risk row counts.
                            If zeileSpalteVersRisiko.actTarifFeld <> "" Then
                                'Ungleich, weil eine Spalte Tarif hat, aber Datensatz nicht
                                filterMatchTest = nzStr(zeileRealRisk.getValue(zeileSpalteVersRisiko.actTarifFeld)) = zeileSpalteVersRisiko.actTarifDaten
                            End If
                            If filterMatchTest Then
                                ' Each risk row is calculated with its own record, so the formula
                                ' reads that risk's values, not the contract's.
                                einzelBetrag = zeileSpalteVersRisiko.actFormel.calcProvBetragJahr(zw, zeileRealRisk, problem, 0.0, "", " (" & zeileSpalteVersRisiko.actDef.actBezeichnung & ")", vonZeitraum)
                                If einzelBetrag Is Nothing Then Exit Function
                                Dim provText As String = "Provision für Vertragsrisiko: " & zeileSpalteVersRisiko.actDef.actBezeichnung
                                If (zeileSpalteVersRisiko.actTarifFeld <> "") Then
                                    provText = provText & ", Tarif: " & zeileSpalteVersRisiko.actTarifDaten
                                End If
                                meineProvision.addUnterberechnung(einzelBetrag, provText)
                            End If
                        Next
                    End If
                End If
            Next
            calcAgenturJProvGesamt = meineProvision

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The AP branch takes the full new commission and subtracts the old commission scaled to the
    ''' share of the liability period that the old contract still covers. The BP branch calculates a
    ''' yearly commission only on the premium difference.
    ''' </summary>
    Private Function calcKonvertierung(ByVal agenturFormel As ClassAgenturFormel, _
                                       ByRef problem As String, ByVal zw As typZahlungsweise, vonZeitraum As Date) As ClassHauptberechnung
        calcKonvertierung = Nothing
        Try
            If agenturFormel.actArt = typProvisionsArt.AP Then
                Dim vgl = agenturFormel.actFormel.calcProvBetragJahr(zw, actRecord, problem, 0, "", " (Agentur-Provision)", vonZeitraum)
                If vgl Is Nothing Then Exit Function

                Dim hauptBerechnung As New ClassHauptberechnung(vgl)

                ' Passes the old annual net premium and its label where the normal call passes 0
                ' and an empty string, to get the commission on the old premium.
                Dim alt = agenturFormel.actFormel.calcProvBetragJahr(zw, actRecord, problem, actJahresNettobeitragAlt, "Alter Netto-Jahresbeitrag", " (Konvertierung Agentur-Provision)", vonZeitraum)
                If alt Is Nothing Then Exit Function
                If alt.getBetrag() <> 0 Then
                    ' For example, a liability period of 12 months spanning 365 days, with the old
                    ' expiry 73 days after vonZeitraum, makes the old amount count for 73/365 of
                    ' its value. tageBisAblauf is positive because the caller requires vonZeitraum
                    ' to be before actAblaufAlt.
                    Dim stornoDate = DateAdd("m", CInt(agenturFormel.actStornohaftungszeit), vonZeitraum)
                    Dim stornoTage As Integer = CInt(DateDiff("d", vonZeitraum, stornoDate))
                    Dim tageBisAblauf As Integer = CInt(DateDiff("d", vonZeitraum, actAblaufAlt.Value))

                    alt.mulDiv(tageBisAblauf, stornoTage, "Anteilsmäßige alte Provision")

                    hauptBerechnung.subtractUnterberechnung(alt, "Konvertierung")
                End If
                calcKonvertierung = hauptBerechnung
            Else
                '######################### BP Konvertierung ##########################

                Dim konvertierungsDifferenz = actJahresNettoBeitrag - actJahresNettobeitragAlt

                ' BP conversion always uses the yearly payment mode, whatever zw was passed in.
                Dim ret = agenturFormel.actFormel.calcProvBetragJahr(typZahlungsweise.jährlich, actRecord, problem, konvertierungsDifferenz, "Beitragserhöhung", " (Agentur-Provision)", vonZeitraum)
                If ret Is Nothing Then Exit Function
                calcKonvertierung = New ClassHauptberechnung(ret)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Needs a change date plus one of the three status texts, matched case-insensitively. Any
    ''' other AFB value is not an increase.
    ''' </summary>
    Public Function isErhöhung() As Boolean
        isErhöhung = False
        Try
            isErhöhung = actErhöhungsdatum.HasValue AndAlso (actErhöhungsstatus = "Beitragsanpassung" Or actErhöhungsstatus = "Indexanpassung" Or actErhöhungsstatus = "Dynamik")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Gives the date the premium applies from. An increase counts only if no due date is given or
    ''' the due date is on or after the change date; otherwise it falls back to the commission
    ''' begin, then the contract begin.
    ''' </summary>
    Public Function getBeitragsStand(Optional ByVal vonFälligkeit As Date? = Nothing) As Date?
        getBeitragsStand = Nothing
        Try
            Dim istErhöhung = isErhöhung()
            If istErhöhung And vonFälligkeit.HasValue Then
                ' Reading Value is safe here, because isErhöhung is only True when the change date
                ' has a value.
                istErhöhung = vonFälligkeit.Value >= actErhöhungsdatum.Value
            End If
            If istErhöhung Then
                getBeitragsStand = actErhöhungsdatum
            Else
                If actProvBeginn.HasValue Then
                    getBeitragsStand = actProvBeginn
                Else
                    getBeitragsStand = actVertragBeginn
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Source of every field below. The fields change only when update runs, not when the record is
    ''' edited.
    ''' </summary>
    Public actRecord As ClassObjektRecord
    Public actID As String
    Public actIDVermittler As String
    Public actBeteiligung1, actBeteiligung2 As String
    Public actSpartenNr As String
    Public actHauptspartenNr As String
    Public actIDAdresse As String
    Public actIDAgentur As String
    Public actIDVU As String
    ''' <summary>
    ''' Filled from the column IDVUAbrechnung, not from a column named after this field.
    ''' </summary>
    Public actEingereichtÜber As String                     'Für Provision Verteilung
    Public actIDVermittlernummer As String
    Public actVertragsnummer As String

    Public actVertragsstatus As typVertragsstatus
    Public actZWDefault As typZahlungsweise
    Public actJahresNettoBeitrag As Double
    Public actGesVersSumme As Double
    ''' <summary>
    ''' Derived in update from restLaufzeit or from the contract dates; it is not a column of its
    ''' own.
    ''' </summary>
    Public actLaufzeitMonate As Integer
    Public actHauptfälligkeitDefault As String

    Public actIDOwner As String
    Public actArtOption As ModulProvision.typArtOptionVertrag
    Public actIDAgenturFormelAP As String
    Public actIDAgenturFormelBP As String
    ''' <summary>
    ''' A non-zero value replaces the whole BP calculation in calcAgenturJProvGesamt.
    ''' </summary>
    Public actAbwProvJahrBP As Double

    ''' <summary>
    ''' These dates are private and reach callers only through the getter functions, which apply the
    ''' status and fallback rules.
    ''' </summary>
    Private actVertragBeginn As DateTime?
    Private actVertragAblauf As Date?
    Private actStornodatum As Date?
    Private actProvAblauf As Date?
    Private actProvBeginn As Date?
    Public actErhöhungsdatum As Date? 'Arbeitsfeld Beitragsanpassung
    Public actErhöhungsstatus As String 'Risikofeld AFB
    Public actJahresNettobeitragAlt As Double
    ''' <summary>
    ''' Set only for Austrian applications, from the column Änderungsdatum. Together with a non-zero
    ''' actJahresNettobeitragAlt it triggers calcKonvertierung.
    ''' </summary>
    Public actAblaufAlt As Date?

End Class
