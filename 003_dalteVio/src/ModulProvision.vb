' Holds the identifiers, enumerations and small helpers that the commission (Provision) code
' shares: object-definition, property, application and account IDs, plus functions that build
' SQL-style filter strings, parse "day/month" due-date text, turn a payment frequency into months
' and choose the best-matching formula record for a contract. getFormelFilter narrows candidate
' formula records on the same columns that findFormel then scores, and getGültigkeitsSelektion
' adds the validity-date condition to that filter. The module keeps no state between calls. Each
' helper sets a default result first, catches any exception, reports it through
' ModulMeldung.showError and returns that default. Option Compare Text makes every = and <> on
' strings here case-insensitive, including the tariff comparison in findFormel.
Option Compare Text

Imports elteTra
Imports System.ServiceModel
Imports System.Text.RegularExpressions

Public Module ModulProvision
    'Dokumentvorlagen
    Public Const VORLAGE_DECKBLATT As String = "Abrechnungs-Deckblatt.doc"

    'Abfragen
    Public Const ABFRAGE_AUSZAHLUNGSLISTE As String = "Provision-Vermittler-Auszahlungsliste.abf"
    Public Const ABFRAGE_ABRECHNUNGSLISTE As String = "Provision-Vermittler-Abrechnungsliste.abf"
    Public Const ABFRAGE_VERMITTLER_FORDERUNGEN As String = "Offene Vermittler-Forderungen.abf"
    Public Const ABFRAGE_VERMITTLER_BUCHUNGEN As String = "Provision-Vermittler-Buchungsliste.abf"
    Public Const ABFRAGE_BUCHUNGSSTATISTIK As String = "Provision-Buchungsstatistik.abf"
    Public Const ABFRAGE_AGENTUR_FORDERUNGEN_BUCHUNGEN As String = "Provision-Agentur-Forderungen_Buchungen.abf"
    Public Const ABFRAGE_AGENTUR_BUCHUNGEN As String = "Provision-Agentur-Buchungen.abf"

    ''' <summary>
    ''' getDefAgenturFormel maps only AP to the closing-commission definition, so BP,
    ''' Einmalprovision, the Hinweis values (97 to 99) and unbekannt all resolve to the follow-up
    ''' definition.
    ''' </summary>
    Public Enum typProvisionsArt
        unbekannt = 0
        AP = 1
        BP = 2
        Einmalprovision = 3
        HinweisAP = 97
        HinweisBP = 98
        HinweisAllgemein = 99
    End Enum

    Public Enum typeChange
        none = 0
        changed = 1
        deleted = 2
        booked = 3
    End Enum

    Public Enum typeBeteiligungsAbrechnung
        übergeordnet = 0
        untergeordnet = 1
        gleichwertig = 2
    End Enum


    Public Enum abweichungsTyp
        unbekannt
        prozent
        betrag
    End Enum

    Public Enum typAgenturProvErg
        typOk = 1
        typProblem = 2
        typError = 3
    End Enum

    Public Enum buchungAbgleichStatus
        istGleichSoll = 1
        istGrößerSoll = 2
        istKleinerSoll = 3
        istOhneSoll = 4
    End Enum

    Public Enum typReferenzStatus
        leer = 0
        folgebuchung = 1
        nachbuchung = 2
        stornobuchung = 3
        stornoreserve = 4
        erhöhung = 5
    End Enum

    ''' <summary>
    ''' getVertragsStatusListe writes these values into SQL as plain integers, partly as bare
    ''' literals (1, 2, 3, 4, 9), so changing a value here changes which stored statuses that filter
    ''' selects.
    ''' </summary>
    Public Enum typVertragsstatus As Integer
        ablauf = -11
        ablehnung = -10
        anfrage = -9
        vorläufigeDeckung = -8
        bestandsübertragung = -7
        archiv = -6
        untervertrag = -5
        kündigung = -4
        angebot = -3
        antrag = -2
        fremdvertrag = -1
        aktiv = 1
        lebendKurzfristigUnterjährig = 2
        ruhendAnwartschaft = 3
        storniert = 4
        ruhendBeitragsfrei = 5
        beitragsfrei = 6
        beitragsfreiDurchLeistung = 7
        beitragsstundung = 8
        sonstiges = 9
    End Enum

    Public Enum typProvisionVorlageAbfrage
        abrechnungsliste = 2
        auszahlungsliste = 3
        vermittlerForderungenBuchungen = 4
        agenturForderungenBuchungen = 5
        agenturBuchungen = 6
    End Enum

    Public Enum typArtOptionVertrag
        AP_BP = 0
        AP = 1
        BP = 2
        Keine
    End Enum

    ''' <summary>
    ''' Positive values are payments per year, which getZWMonate divides into 12: monatlich (12)
    ''' gives 1 month, vierteljährlich (4) gives 3, jährlich (1) gives 12; Einmalbetrag is the only
    ''' value it special-cases, returning 0.
    ''' </summary>
    Public Enum typZahlungsweise
        Einmalbetrag = -2
        jährlich = 1
        halbjährlich = 2
        vierteljährlich = 4
        monatlich = 12
        wieVertragAP = -1
        wieVertragBP = 0
    End Enum

    Public Enum typZeitraum
        nichts = 0
        Jahr = 1
        Monat = 2
        ZW = 3
    End Enum

    ''' <summary>
    ''' findFormel returns these values, and getFormelError turns them into messages; FormelGefunden
    ''' has no message there and yields an empty string.
    ''' </summary>
    Public Enum typFormelSuche
        Fehler
        UngültigesTariffeld
        KeinePassendeFormel
        MehrereZutreffendeFormeln
        FormelGefunden
        KeineFormelnHinterlegt
        UngültigeVertragsFormel
    End Enum

    Public Enum typFormel
        prozent
        promille
        betrag
        formel
        monatsbeiträge
        prozentAgentur
        prozentVermittler
        keine
    End Enum

    ' EIGENSCHAFTEN KONSTANTEN

    Public Const IDObjektGesellschaften As String = "-61"
    Public Const IDObjektGesellschaftenAktive As String = "676573"
    Public Const IDObjektAgenturProvisionsDefinition As String = "356783762"
    Public Const IDObjektAgenturProvisionsDefinitionFolge As String = "356783759"
    Public Const IDObjektAgenturProvisionsDefinitionAbschluss As String = "356783761"

    ''' <summary>
    ''' These aliases share their values with the follow-up and closing definitions, so code using
    ''' either name reaches the same object definition.
    ''' </summary>
    Public Const IDObjektAbschlussProvision As String = IDObjektAgenturProvisionsDefinitionAbschluss
    Public Const IDObjektLaufendeCourtage As String = IDObjektAgenturProvisionsDefinitionFolge

    Public Const IDObjektVermittlerProvisionsDefinition As String = "356783770"
    Public Const IDObjektVermittlerStandardDefinition As String = "356783763"
    Public Const IDObjektVermittlerBeteiligungDefinition As String = "356783768"

    Public Const IDObjektAbrechnungen As String = "356783769"

    Public Const IDObjektBuchungenBasis As String = "fb36fe3a-f643-402b-b28c-f10efdc76aeb"
    Public Const IDObjektAgenturBuchungenBasis As String = "c6603b4d-ee91-48fd-9c04-700c8a2b4151"
    Public Const IDObjektAgenturIstBuchungen As String = "05862626-e4bb-41e2-9cfb-8bdd62a6744f"
    Public Const IDObjektAgenturSollBuchungen As String = "7c00eadb-250f-419d-914d-22d0fb82bdd2"
    Public Const IDObjektVermittlerBuchungenBasis As String = "db6bf091-51cd-4f42-a823-a6fdf8a92129"
    Public Const IDObjektVermittlerIstBuchungen As String = "dfaadbbf-831b-4f97-895d-ba381453a753"
    Public Const IDObjektVermittlerSollBuchungen As String = "21a0bba5-ebb5-4f99-a197-d3f216a6d3a0"
    Public Const IDObjektRisikoProvisionsDefinition As String = "356783764"
    Public Const IDObjektMitarbeiterZuordnungen As String = "356783765"
    Public Const IDObjektVermittlerAufteilung As String = "6acd2cec-5cd5-4b28-8176-63b9009896bc"
    Public Const IDObjektVermittlerNummern As String = "78497283"
    Public Const IDObjektSparten As String = "-274622228"
    Public Const IDObjektKonten As String = "356783758"
    Public Const IDObjektImportZuordnungen As String = "40887900-1a7c-4cc3-a1c2-4191a469ac10"

    Public Const IDEigenschaftProvArt As String = "9314756a-b765-477e-9959-420679cfd1d8"
    Public Const IDEigenschaftBezugsWert As String = "f0c26231-4024-418a-801e-502202af0760"
    Public Const IDEigenschaftBezugInfo As String = "6c5090a9-ed3d-4132-a483-e3a3d96ed949"
    Public Const IDEigenschaftProvBeginn As String = "189c9bc3-5fb0-4138-8072-ff7c4c5d0bb0"
    Public Const IDEigenschaftProvAblauf As String = "02c4d804-fa5f-4515-9293-99a3a05407ca"
    Public Const IDEigenschaftIDAgenturFormelAP As String = "8ef41f60-56ce-4d97-82ea-f3f4a0d608f7"
    Public Const IDEigenschaftIDAgenturFormelBP As String = "a84f7c00-8d5b-4c4f-8b27-3aef334035be"
    Public Const IDEigenschaftAbwProvJahrBP As String = "14cc4ed5-e4c7-4482-9792-c1f2e4f358be"

    Public Const IDEigenschaftProvartProdukt As String = "609a324c-0b0a-421c-8348-7ebe25b9f9fa" 'Eingabefelder VU/Produkt/Provisionsart bzw. Provisionsformular

    Public Const IDApplikationD As String = "15"
    Public Const IDApplikationAustria As String = "16"
    Public Const IDApplikationCH As String = "600"

    Public Const PROTOKOLL_INFO_PROVISION As String = "Provisionsmodul"

    Public Const IDKontoEinzahlung As String = "2079338299"
    Public Const IDKontoAuszahlung As String = "2079338399"
    Public Const IDKontoSRAgentur As String = "1022844939"
    Public Const IDKontoSRVermittler As String = "1016554700"
    Public Const IDKontoAP As String = "1016546449"
    Public Const IDKontoBP As String = "-1653517442"

    ''' <summary>
    ''' Returns a condition on system_idObject; with vermittlerDefs set, it accepts a second object
    ''' ID as well as the one used for agency definitions alone.
    ''' </summary>
    Public Function getMaAgenturFilter(vermittlerDefs As Boolean) As String
        getMaAgenturFilter = ""
        Try
            If vermittlerDefs Then
                getMaAgenturFilter = "system_idObject IN ('366304453', '253453361')"
            Else
                getMaAgenturFilter = "system_idObject='366304453'"
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The result comes from applikation.getObjektDefinition with the ID chosen by commission type;
    ''' it stays Nothing if that call throws.
    ''' </summary>
    Public Function getDefAgenturFormel(applikation As ClassApplikation, provArt As typProvisionsArt) As ClassObjektDefinition
        getDefAgenturFormel = Nothing
        Try
            Dim idDef As String

            Select Case provArt
                Case typProvisionsArt.AP
                    idDef = IDObjektAgenturProvisionsDefinitionAbschluss
                Case Else 'BP, Einmal, Hinweise Allgemein
                    idDef = IDObjektAgenturProvisionsDefinitionFolge
            End Select

            getDefAgenturFormel = applikation.getObjektDefinition(idDef, True)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Picks the participation definition when istBeteiligung is True and the standard Vermittler
    ''' definition otherwise; findFormel uses this for every Vermittler search.
    ''' </summary>
    Public Function getDefVermittlerFormel(applikation As ClassApplikation, istBeteiligung As Boolean) As ClassObjektDefinition
        getDefVermittlerFormel = Nothing
        Try
            Dim idDef As String
            If istBeteiligung Then
                idDef = IDObjektVermittlerBeteiligungDefinition
            Else
                idDef = IDObjektVermittlerStandardDefinition
            End If

            getDefVermittlerFormel = applikation.getObjektDefinition(idDef, True)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Rewrites formel in place, replacing bracketed placeholders with values from record. On
    ''' failure it returns False and sets problem; problem is cleared first, so a caller never sees
    ''' text from an earlier call, and after an exception it stays empty while the result is False.
    ''' </summary>
    Public Function provPlatzhalterErsetzen(record As ClassObjektRecord, ByRef formel As String, ByRef problem As String) As Boolean
        provPlatzhalterErsetzen = False
        Try
            problem = ""
            Dim ersetzen As New ClassPlatzhalterErsetzen(record.actApplikation, Nothing)
            If ersetzen.platzhalterErsetzenFormel(formel, record, Nothing, "[", "]", False, Nothing) = False Then
                problem = "Ungültiger Platzhalter in Formel"
                Exit Function
            End If
            provPlatzhalterErsetzen = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function isAustria(applikation As ClassApplikation) As Boolean
        isAustria = False
        Try
            ' Compares the current application ID with the string constant IDApplikationAustria;
            ' any other ID, including the German or Swiss ones, gives False.
            isAustria = applikation.actApplIDApplikation() = ModulProvision.IDApplikationAustria
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads the day part of a "day/month" string: "15/3" finds the slash at position 3 and
    ''' converts "15" to 15. An empty string, no slash, a leading slash ("/3") or a non-numeric day
    ''' gives 0; the value is not checked against a range.
    ''' </summary>
    Public Function getFälligTag(Fälligkeit As String) As Integer
        getFälligTag = 0
        Try
            If Fälligkeit = "" Then Exit Function
            Dim pos As Integer
            pos = InStr(Fälligkeit, "/", CompareMethod.Text)
            If pos <= 1 Then Exit Function
            Dim txtTag As String
            txtTag = Left(Fälligkeit, pos - 1)
            If Not IsNumeric(txtTag) Then Exit Function
            getFälligTag = CInt(txtTag)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads everything after the first slash as the month: "15/3" yields 3. It returns 0 for no
    ''' slash, a trailing slash or non-numeric text, does not check the day part, so "/3" also
    ''' yields 3, and does not limit the range, so "1/13" yields 13.
    ''' </summary>
    Public Function getFälligMonat(Fälligkeit As String) As Integer
        getFälligMonat = 0
        Try
            If Fälligkeit = "" Then Exit Function
            Dim pos As Integer
            pos = InStr(Fälligkeit, "/", CompareMethod.Text)
            If pos = 0 Or pos = Len(Fälligkeit) Then Exit Function
            Dim txtMonat As String
            txtMonat = Mid(Fälligkeit, pos + 1)
            If Not IsNumeric(txtMonat) Then Exit Function
            getFälligMonat = CInt(txtMonat)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function getZWMonate(zw As typZahlungsweise) As Integer
        getZWMonate = 0
        Try
            ' Einmalbetrag needs its own branch because 12 / -2 would give -6 months; every other
            ' value is divided into 12 and rounded by CInt.
            Select Case zw
                Case typZahlungsweise.Einmalbetrag
                    getZWMonate = 0
                Case Else
                    getZWMonate = CInt(12 / zw)
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Counts calendar-month boundaries and ignores the day: the last day of one month and the
    ''' first day of the next give 1, two dates in the same month give 0, and bis before von gives a
    ''' negative number.
    ''' </summary>
    Public Function getDateMonthDiff(von As Date, bis As Date) As Integer
        getDateMonthDiff = 0
        Try
            getDateMonthDiff = bis.Year * 12 + bis.Month - (von.Year * 12 + von.Month)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' An empty ID returns "" without a lookup; otherwise the short info of that record in the
    ''' Mitarbeiter/Vermittler definition is returned.
    ''' </summary>
    Public Function getVermittlerName(applikation As ClassApplikation, IDMitarbeiter As String) As String
        getVermittlerName = ""
        Try
            If IDMitarbeiter = "" Then Exit Function
            getVermittlerName = applikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True).getKurzinfo(IDMitarbeiter)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    'macht die Logik klarer, Erweiterung und Wartung leichter
    Public Function getFormelError(typ As typFormelSuche, flagAgentur As Boolean) As String
        getFormelError = ""
        Try
            Dim ag As String
            If flagAgentur Then
                ag = "Agentur"
            Else
                ag = "Vermittler"
            End If
            ' ag only changes the wording of the three "Formel" messages; FormelGefunden and any
            ' unlisted value leave the result as "".
            Select Case typ
                Case typFormelSuche.Fehler
                    getFormelError = "Fehler"
                Case typFormelSuche.KeineFormelnHinterlegt
                    getFormelError = "Keine " & ag & "-Formel hinterlegt"
                Case typFormelSuche.KeinePassendeFormel
                    getFormelError = "Keine passende " & ag & "-Formel gefunden"
                Case typFormelSuche.MehrereZutreffendeFormeln
                    getFormelError = "Mehrere zutreffende " & ag & "-Formeln"
                Case typFormelSuche.UngültigesTariffeld
                    getFormelError = "Ungültiges Tariffeld"
                Case typFormelSuche.UngültigeVertragsFormel
                    getFormelError = "Ungültige Provisions-Formel im Vertrag"
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds a validity condition for the given date: the start is inclusive, the end exclusive,
    ''' and nulls mean open-ended. Because AND binds tighter than OR, the last part separately
    ''' admits zero-length records whose gültigVon and gültigBis both equal the date. Without a
    ''' date, the result is "".
    ''' </summary>
    Public Function getGültigkeitsSelektion(vonZeitraum As Date?) As String
        getGültigkeitsSelektion = ""
        Try
            If Not vonZeitraum.HasValue Then Exit Function
            Dim zeitraum As String
            zeitraum = ModulSql.sqlDateKonst(vonZeitraum.Value, True)
            getGültigkeitsSelektion = "(gültigVon is null OR gültigVon<=" & zeitraum & ") AND (gültigBis is null OR gültigBis>" & zeitraum & ") OR gültigVon=gültigBis AND gültigVon=" & zeitraum
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Adds a CRLF only between lines: starting from "" and appending "a" then "b" gives "a" &amp;
    ''' vbCrLf &amp; "b", with no leading break.
    ''' </summary>
    Public Sub appendZeile(ByRef text As String, zeile As String)
        Try
            If text <> "" Then text = text & vbCrLf
            text = text & zeile
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the active formula records matching formelSelektion from the agency or Vermittler
    ''' definition, scores each against the contract and returns the single highest scorer. Ties at
    ''' the top give MehrereZutreffendeFormeln unless ersteFallsMehrereErlaubt is set. recordFormel
    ''' is set to Nothing before loading, so on every result other than FormelGefunden the caller
    ''' gets Nothing.
    ''' </summary>
    Public Function findFormel(applikation As ClassApplikation, istVermittler As Boolean, istBeteiligung As Boolean, provArt As typProvisionsArt, vertrag As ClassVertrag, formelSelektion As String, ByRef recordFormel As ClassObjektRecord, ersteFallsMehrereErlaubt As Boolean, Optional IDVUAgenturFormel As String = "") As typFormelSuche
        findFormel = typFormelSuche.Fehler
        Dim IDVUAbrechnungFormel As String = ""
        Try
            Dim rs As ClassObjektRecordset
            ' The contract definition is used only to check that a formula's TarifFeldGebundenAn
            ' names a real contract property; without it the search returns Fehler.
            Dim defFormel As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektVerträge, True)
            If defFormel Is Nothing Then Exit Function
            Dim def As ClassObjektDefinition
            If istVermittler Then
                def = getDefVermittlerFormel(applikation, istBeteiligung)
            Else
                def = getDefAgenturFormel(applikation, provArt)
            End If
            Dim tarifFeld As String
            Dim tarifFeldKorrekt As Boolean
            Dim flagTarifGefunden As Boolean
            Dim punkte As Integer
            Dim max, ident As Integer
            recordFormel = Nothing

            Dim recordP As ClassObjektRecord = Nothing
            max = 0
            ident = 0
            ' A Nothing recordset leaves the result at Fehler, while an empty one is reported
            ' separately as KeineFormelnHinterlegt.
            rs = applikation.loadRecords(def, "*", formelSelektion, "", 0, True, deleteAuswahl.nurAktive, Nothing, Nothing)
            If rs Is Nothing Then Exit Function
            If rs.Count = 0 Then
                findFormel = typFormelSuche.KeineFormelnHinterlegt
                Exit Function
            End If
            For Each record As ClassObjektRecord In rs
                flagTarifGefunden = False
                punkte = 0
                tarifFeld = ModulDatentypenSystem.nzStr(record.getValue("TarifFeldGebundenAn"))
                ' A record without a tariff binding passes the tariff gate for every contract but
                ' earns no tariff points.
                If tarifFeld = "" Then
                    flagTarifGefunden = True
                Else
                    ' One record naming an unknown contract property aborts the whole search with
                    ' UngültigesTariffeld, even if other records would match.
                    tarifFeldKorrekt = defFormel.findEigenschaft(tarifFeld, True) IsNot Nothing
                    If Not tarifFeldKorrekt Then
                        findFormel = typFormelSuche.UngültigesTariffeld
                        Exit Function
                    Else
                        Dim TarifFeldInhalt As String
                        Dim TarifDatenFormel As String
                        TarifFeldInhalt = Trim(ModulDatentypenSystem.nzStr(vertrag.actRecord.getValue(tarifFeld)))
                        TarifDatenFormel = Trim(ModulDatentypenSystem.nzStr(record.getValue("TarifDaten")))

                        ' Both sides are trimmed and compared case-insensitively under Option
                        ' Compare Text; two empty values pass the gate, but the 512 points need a
                        ' non-empty match.
                        flagTarifGefunden = TarifFeldInhalt = TarifDatenFormel
                        If (TarifDatenFormel <> "") And (TarifFeldInhalt = TarifDatenFormel) Then punkte += 512
                    End If
                End If
                If flagTarifGefunden Then
                    Dim IDSpF, IDHSp, IDVUFormel, IDVNr As String

                    IDSpF = ModulDatentypenSystem.nzStr(record.getValue("IDSparte"))
                    IDHSp = ModulDatentypenSystem.nzStr(record.getValue("IDHauptsparte"))
                    IDVUFormel = ModulDatentypenSystem.nzStr(record.getValue("IDVU"))
                    IDVNr = ModulDatentypenSystem.nzStr(record.getValue("IDVermittlernummer"))


                    ' Weights rank the criteria: tariff 512, Sparte 256, Hauptsparte 128,
                    ' Vermittlernummer 64, billing VU or agency VU 32, VU 16. Each weight exceeds
                    ' the sum of all smaller ones (256 > 128+64+32+16 = 240), so a Sparte-plus-VU
                    ' match (272) beats Hauptsparte, Vermittlernummer and VU together (208). The 8
                    ' points go only to records with all four fields empty.
                    If IDSpF = "" And IDHSp = "" And IDVUFormel = "" And IDVNr = "" Then
                        punkte += 8
                    Else
                        ' A non-empty field that differs from the contract adds nothing but does
                        ' not exclude the record here; excluding such records is left to the
                        ' selection filter.
                        If IDSpF <> "" And vertrag.actSpartenNr = IDSpF Then punkte += 256
                        If IDHSp <> "" And vertrag.actHauptspartenNr = IDHSp Then punkte += 128
                        If IDVNr <> "" And vertrag.actIDVermittlernummer = IDVNr Then punkte += 64
                        If IDVUFormel <> "" And vertrag.actIDVU = IDVUFormel Then punkte += 16

                        If istVermittler Then
                            ' For Vermittler formulas, 32 points go to a record whose VU equals
                            ' the VU passed in as IDVUAgenturFormel when that VU differs from the
                            ' contract's own VU.
                            If IDVUFormel <> "" And IDVUFormel = IDVUAgenturFormel And vertrag.actIDVU <> IDVUFormel Then punkte += 32
                        Else
                            IDVUAbrechnungFormel = ModulDatentypenSystem.nzStr(record.getValue("IDVUAbrechnung"))
                            ' For agency formulas, 32 points go when the record's IDVUAbrechnung
                            ' equals the contract's actEingereichtÜber; an empty
                            ' actEingereichtÜber never scores.
                            If vertrag.actEingereichtÜber <> "" And vertrag.actEingereichtÜber = IDVUAbrechnungFormel Then punkte += 32
                        End If
                    End If

                    ' Records scoring 0 are ignored. The first record to reach a new maximum is
                    ' kept and ident resets to 1; later records with the same score only raise
                    ' ident. With equal scores, the earliest record in recordset order wins.
                    If punkte > 0 Then
                        If punkte = max Then
                            ident += 1
                        ElseIf punkte > max Then
                            max = punkte
                            ident = 1
                            recordP = record
                        End If
                    End If
                End If
            Next

            ' recordP stays Nothing when no record passed the tariff gate with a positive score.
            If recordP Is Nothing Then
                findFormel = typFormelSuche.KeinePassendeFormel
                Exit Function
            ElseIf ident > 1 Then
                ' When the first of several equal records is allowed, execution falls through and
                ' returns FormelGefunden with recordP.
                If ersteFallsMehrereErlaubt Then
                    recordFormel = recordP
                Else
                    findFormel = typFormelSuche.MehrereZutreffendeFormeln
                    Exit Function
                End If
            End If

            recordFormel = recordP
            findFormel = typFormelSuche.FormelGefunden
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds the SQL condition for candidate formula records: each optional column must be NULL or
    ''' equal to the contract's value, and single quotes are doubled so a value such as a'b becomes
    ''' 'a''b'. IDMitarbeiter is always required exactly. The validity-date condition for
    ''' vonZeitraum is appended last.
    ''' </summary>
    Public Function getFormelFilter(vonZeitraum As Date?, vertrag As ClassVertrag, IDMitarbeiter As String, IDAgentur As String, flagVermittler As Boolean, Optional IDVUAgenturFormel As String = "") As String
        getFormelFilter = ""
        Try
            'IDSparte, IDHauptsparte, IDVermittlernummer, IDVU werden im Rahmen der Datensatzauswahl geprüft.
            getFormelFilter = "IDMitarbeiter='" & Replace(IDMitarbeiter, "'", "''") & "'" _
                            & " AND (IDVermittlerNummer IS NULL OR IDVermittlerNummer='" & Replace(vertrag.actIDVermittlernummer, "'", "''") & "')" _
                            & " AND (IDHauptsparte IS NULL OR IDHauptsparte='" & Replace(vertrag.actHauptspartenNr, "'", "''") & "')" _
                            & " AND (IDSparte IS NULL OR IDSparte='" & Replace(vertrag.actSpartenNr, "'", "''") & "')"
            ' Vermittler formulas may be bound to the agency and may carry either the agency
            ' formula's VU or the contract's VU, matching the two ways findFormel scores the VU
            ' for Vermittler.
            If flagVermittler Then
                getFormelFilter = getFormelFilter _
                                  & " AND (IDAgentur IS NULL OR IDAgentur='" & Replace(IDAgentur, "'", "''") & "')" _
                                  & " AND (IDVU IS NULL OR IDVU='" & Replace(IDVUAgenturFormel, "'", "''") & "' OR IDVU='" & Replace(vertrag.actIDVU, "'", "''") & "')"
            Else
                getFormelFilter = getFormelFilter _
                                  & " AND (IDVU IS NULL OR IDVU='" & Replace(vertrag.actIDVU, "'", "''") & "')"
                ' The IDVUAbrechnung condition is added only when the contract has a submission
                ' VU; otherwise that column is not restricted.
                If vertrag.actEingereichtÜber <> "" Then
                    getFormelFilter = getFormelFilter _
                                    & " AND (IDVUAbrechnung IS NULL OR IDVUAbrechnung='" & Replace(vertrag.actEingereichtÜber, "'", "''") & "')"
                End If
            End If
            getFormelFilter = appendBedingung(getFormelFilter, getGültigkeitsSelektion(vonZeitraum), "AND")
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function getVertragsStatusListe(feld As String) As String
        getVertragsStatusListe = ""
        Try
            ' The bare literals are aktiv (1), lebendKurzfristigUnterjährig (2), storniert (4),
            ' ruhendAnwartschaft (3) and sonstiges (9); for feld "Status" the result is "Status IN
            ' (-11,1,-2,-4,2,4,3,9,6)".
            getVertragsStatusListe = feld & " IN (" & typVertragsstatus.ablauf & "," & 1 & "," & typVertragsstatus.antrag & "," & typVertragsstatus.kündigung & "," & 2 & "," & 4 & "," & 3 & "," & 9 & "," & typVertragsstatus.beitragsfrei & ")"
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function getWieMAAgentur(applikation As ClassApplikation, IDMAAgentur As String, maAgenturSelbstFallsLeer As Boolean) As String
        getWieMAAgentur = ""
        Dim error2, IDMitarbeiterProv As Object
        error2 = Nothing
        IDMitarbeiterProv = Nothing
        Dim defProv As ClassObjektDefinition
        Try
            ' The default is the agency employee's own ID or "", chosen by
            ' maAgenturSelbstFallsLeer; it stays the result when the lookup fails or finds an
            ' empty mapped ID.
            If maAgenturSelbstFallsLeer Then getWieMAAgentur = IDMAAgentur Else getWieMAAgentur = ""
            defProv = applikation.getObjektDefinition(ModulProvision.IDObjektMitarbeiterZuordnungen, True)
            ' Looks up the mapped commission employee in the active employee-assignment records,
            ' with the ID quoted by doubling single quotes.
            If applikation.dlookupSel(defProv, "IDMitarbeiterProv", "IDMitarbeiter='" & Replace(IDMAAgentur, "'", "''") & "'", IDMitarbeiterProv, error2, "", deleteAuswahl.nurAktive) Then
                If ModulDatentypenSystem.nzStr(IDMitarbeiterProv) = "" Then Exit Function
                getWieMAAgentur = ModulDatentypenSystem.nzStr(IDMitarbeiterProv)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function checkFormatHauptfälligkeit(hauptfälligkeit As String) As Boolean
        checkFormatHauptfälligkeit = False
        Try
            ' Checks only the shape: one or two digits, a slash, then one or two digits, so "1/12"
            ' and "01/1" pass, "1/123" fails, and "32/13" passes because ranges are not checked. A
            ' Nothing argument throws inside IsMatch and ends in showError with False.
            checkFormatHauptfälligkeit = Regex.IsMatch(hauptfälligkeit, "^\d{1,2}/\d{1,2}$")
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
End Module
