' Regenerates expected agency commission bookings for a date range [von, bis) and adds pro-rata
' reversal bookings for contracts that end inside that range. provSollBuchungenAnlegen streams the
' selected contracts and hands each one to insertVertragsBuchungen. That function clears earlier
' generated rows, checks the contract and its agency, and then branches into insertAP for
' acquisition commission and insertBP for ongoing commission, or writes a note booking through
' insertHinweis. Both branches look up a formula and amount through getAgenturFormelAndBetrag,
' split the amount across intermediaries with ModulAufteilung, and write rows through
' ModulBuchungen.insertAgenturBuchung. Every step returns an Ok/Problem/Error result: problems
' become note bookings and processing continues, while errors stop the run. Option Compare Text
' makes the string comparisons in this module case-insensitive, for example the increase-status
' tests in insertAP.
Option Compare Text

Imports elteTra

Public Module ModulSollBuchungen


    ''' <summary>
    ''' Drives one complete run. It returns True only when the stream reaches its end, or reaches
    ''' the demo limit, without any per-contract failure. It returns False on a missing definition,
    ''' on a stream error, when the user cancels through the progress object, when a contract fails,
    ''' or when an exception occurs.
    ''' </summary>
    Public Function provSollBuchungenAnlegen(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal vertragsfilter As String, ByVal fortschritt As ClassFortschritt, ByVal von As Date, ByVal bis As Date) As Boolean
        Dim i As Integer
        Dim IDVorgang As String
        Dim maxZeilen As Integer
        Dim selZusatzVertrag As String
        Dim definVertrag As ClassObjektDefinition
        Dim streamVertrag As ClassObjektRecordStreamer
        Dim zeileVertrag As ClassObjektRecord = Nothing
        provSollBuchungenAnlegen = False

        Try
            ' A single id serves the whole run and reaches every booking and note created below as
            ' the vorgang argument, so all rows from one run share it.
            IDVorgang = ModulSystem.newGUID

            ' maxZeilen = 0 means no limit; the loop below checks maxZeilen > 0 before it compares
            ' the counter.
            If provisionsabrechnung.actIsDemo Then
                maxZeilen = 10
                ModulMeldung.aBMsgBox("In der Demo-Version wird nur die Provision für die ersten {Info1} Verträge berechnet!", maxZeilen, "", "", Nothing, System.Windows.MessageBoxImage.None)
            Else
                maxZeilen = 0
            End If

            Dim actIDObjVertrag As String
            ' The archive flag decides which object definition the contracts are read from. Only
            ' in the active-only case does the run first delete generated bookings whose contract
            ' record carries the object id given in the literal.
            If provisionsabrechnung.actArchivVerträgeBerechnen = True Then
                actIDObjVertrag = ModulObjTypConst.IDObjektVerträge
            Else
                actIDObjVertrag = ModulObjTypConst.IDObjektVerträgeAktive

                If fortschritt IsNot Nothing Then
                    fortschritt.update(0, "Forderungen zu Archiv-Verträge löschen ...")
                End If
                selZusatzVertrag = "(SELECT system_idObject FROM Data_Verträge WHERE Data_Verträge.system_ID=Data_Buchungen.IDVertrag)='-54346246'"
                ' Passing Nothing as the contract makes deleteAgenturSollBuchungen apply the
                ' condition without an IDVertrag restriction, so this delete covers every contract
                ' at once.
                deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, Nothing, selZusatzVertrag)
            End If


            definVertrag = provisionsabrechnung.actApplikation.getObjektDefinition(actIDObjVertrag, True)
            ' A missing definition ends the run with False and shows no message.
            If definVertrag Is Nothing Then Exit Function


            ' Only own contracts (Fremdvertrag=0) whose status is in the status list are read; the
            ' caller's filter is then joined to this with AND.
            selZusatzVertrag = "Fremdvertrag=0 AND " & ModulProvision.getVertragsStatusListe("Vertragsstatus")
            selZusatzVertrag = ModulSql.appendBedingung(selZusatzVertrag, vertragsfilter, "AND")
            streamVertrag = New ClassObjektRecordStreamer(provisionsabrechnung.actApplikation, definVertrag, selZusatzVertrag, "*")
            If streamVertrag Is Nothing Then Exit Function

            If fortschritt IsNot Nothing Then
                ' The total count is set once, so the "i/count" text below shows progress against
                ' the full selection.
                fortschritt.setCount(streamVertrag.count())
            End If


            ' i is the 1-based number of the contract about to be processed; it moves forward only
            ' after a contract has been handled successfully.
            i = 1
            While True

                If fortschritt IsNot Nothing Then
                    ' A False from update is treated as cancellation; the function leaves with
                    ' False, and bookings already written for earlier contracts stay in place.
                    If fortschritt.update(i, "Vertrag: " & i & "/" & streamVertrag.count() & "") = False Then
                        Exit Function
                    End If
                End If

                ' nextRecord fills zeileVertrag by reference; its result decides whether to stop
                ' with an error, finish normally, or process the record.
                Select Case streamVertrag.nextRecord(zeileVertrag)

                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Function

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit While

                    Case Else
                        ' One failing contract stops the whole run, because a False from
                        ' insertVertragsBuchungen means an error, not a recorded problem.
                        If insertVertragsBuchungen(zeileVertrag, von, bis, provisionsabrechnung, IDVorgang) = False Then
                            Exit Function
                        End If
                        i = i + 1
                        ' Demo example: with maxZeilen = 10, the counter reaches 11 after the
                        ' tenth contract, and the loop ends with only ten contracts processed.
                        If maxZeilen > 0 And i > maxZeilen Then Exit While
                End Select
            End While
            If fortschritt IsNot Nothing Then
                fortschritt.reset()
            End If

            provSollBuchungenAnlegen = True

        Catch ex As Exception
            ' Any exception is shown to the user, and the function keeps its initial False result.
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds all generated bookings for one contract in a fixed order: remove rows to be
    ''' regenerated, validate the contract, handle AP, handle BP, remove old reversals, then reverse
    ''' amounts beyond the contract end. Problems with the contract or formula are stored as note
    ''' bookings, and the function still returns True. It returns False only when a delete, a note
    ''' insert, or a sub-step reports an error.
    ''' </summary>
    Public Function insertVertragsBuchungen(ByVal zeileVertrag As ClassObjektRecord, ByVal von As Date, ByVal bis As Date, ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal vorgang As String) As Boolean
        Dim vertrag As ClassVertrag
        Dim hinweisProb As String
        Dim agenturFormelFilter As String = ""
        Dim definAgentur As ClassObjektDefinition
        Dim selZusatz As String
        Dim IDAgenturFormel As String
        insertVertragsBuchungen = False

        hinweisProb = ""
        IDAgenturFormel = ""
        Try

            ' Every later step reads the contract's settings from this wrapper, not from the raw
            ' record.
            vertrag = New ClassVertrag(zeileVertrag)

            ' Rows of the art values in the literal are removed on every run before anything else,
            ' so they are regenerated from scratch or dropped.
            selZusatz = "art IN (99,97,98)"
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function

            ' For contracts with no commission option, every booking without an IDReferenzBuchung
            ' is deleted and the function ends successfully; rows that reference another booking,
            ' such as reversals or reserves, are left alone.
            Select Case vertrag.actArtOption
                Case ModulProvision.typArtOptionVertrag.Keine
                    selZusatz = "IDReferenzBuchung is null"
                    If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then
                        Exit Function
                    Else
                        GoTo insertBuchungenEnd
                    End If
            End Select


            ' The filter is built without a date here; it only checks that the contract is valid
            ' and that an agency can be resolved. If it cannot, a general note is written instead
            ' of failing, and no AP/BP processing happens.
            Select Case getAgenturFormelFilter(provisionsabrechnung, vertrag, Nothing, agenturFormelFilter, hinweisProb)
                Case ModulProvision.typAgenturProvErg.typOk
                Case ModulProvision.typAgenturProvErg.typError
                    Exit Function
                Case ModulProvision.typAgenturProvErg.typProblem
                    If insertHinweis(provisionsabrechnung, vertrag, hinweisProb, von, bis, ModulProvision.typProvisionsArt.HinweisAllgemein) Then
                        GoTo insertBuchungenEnd
                    Else
                        Exit Function
                    End If
            End Select

            ' AP is handled for the options AP and AP_BP; any other option falls to the deleteAP
            ' branch, which removes unreferenced AP rows.
            If vertrag.actArtOption = ModulProvision.typArtOptionVertrag.AP Or vertrag.actArtOption = ModulProvision.typArtOptionVertrag.AP_BP Then
                definAgentur = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturProvisionsDefinitionAbschluss, True)
                ' The existence check uses the contract filter against the acquisition-formula
                ' definition. With no match, a note is written only when the always-note setting
                ' is on, and the stale AP rows are then removed through deleteAP.
                If Not provisionsabrechnung.actApplikation.datenVorhanden(definAgentur, agenturFormelFilter) Then
                    If provisionsabrechnung.actImmerAgenturHinweis Then
                        hinweisProb = "Keine passende Agentur-Formel hinterlegt"
                        If Not insertHinweis(provisionsabrechnung, vertrag, hinweisProb, von, bis, ModulProvision.typProvisionsArt.HinweisAP, "", vorgang) Then
                            Exit Function
                        End If
                    End If
                    GoTo deleteAP
                End If


                ' insertAP returns the id of the formula it used through IDAgenturFormel, so a
                ' problem note can point at that formula.
                Select Case insertAP(provisionsabrechnung, vertrag, von, bis, hinweisProb, vorgang, IDAgenturFormel)
                    Case ModulProvision.typAgenturProvErg.typOk
                    Case ModulProvision.typAgenturProvErg.typError
                        Exit Function
                    Case ModulProvision.typAgenturProvErg.typProblem
                        If Not insertHinweis(provisionsabrechnung, vertrag, hinweisProb, von, bis, ModulProvision.typProvisionsArt.HinweisAP, IDAgenturFormel, vorgang) Then
                            Exit Function
                        End If
                End Select


            Else
' Reached either because the contract has no AP option or because no formula matches; in both
' cases unreferenced AP rows from earlier runs must not remain.
deleteAP:
                selZusatz = "art=" & ModulProvision.typProvisionsArt.AP & " AND IDReferenzBuchung is null"
                If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function
            End If


            ' BP mirrors the AP branch, using the follow-formula definition; unlike the AP branch,
            ' a missing definition here ends the function with False.
            If vertrag.actArtOption = ModulProvision.typArtOptionVertrag.BP Or vertrag.actArtOption = ModulProvision.typArtOptionVertrag.AP_BP Then
                definAgentur = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturProvisionsDefinitionFolge, True)
                If definAgentur Is Nothing Then Exit Function
                If Not provisionsabrechnung.actApplikation.datenVorhanden(definAgentur, agenturFormelFilter) Then
                    If provisionsabrechnung.actImmerAgenturHinweis Then
                        hinweisProb = "Keine passende Agentur-Formel hinterlegt"
                        If Not insertHinweis(provisionsabrechnung, vertrag, hinweisProb, von, bis, ModulProvision.typProvisionsArt.HinweisBP, "", vorgang) Then
                            Exit Function
                        End If
                    End If
                    GoTo deleteBP
                End If

                ' The formula id from the AP branch is overwritten by insertBP, so a BP note names
                ' the BP formula.
                Select Case insertBP(provisionsabrechnung, ModulProvision.typProvisionsArt.BP, vertrag, von, bis, hinweisProb, vorgang, IDAgenturFormel)
                    Case ModulProvision.typAgenturProvErg.typOk
                    Case ModulProvision.typAgenturProvErg.typError
                        Exit Function
                    Case ModulProvision.typAgenturProvErg.typProblem
                        If Not insertHinweis(provisionsabrechnung, vertrag, hinweisProb, von, bis, ModulProvision.typProvisionsArt.HinweisBP, IDAgenturFormel, vorgang) Then
                            Exit Function
                        End If
                End Select

            Else
' Removes unreferenced BP rows when the contract has no BP option or no matching formula exists.
deleteBP:
                selZusatz = "art=" & ModulProvision.typProvisionsArt.BP & " AND IDReferenzBuchung is null"
                If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function
            End If

            ' Reversal rows written by checkStorno in earlier runs are deleted here, so the block
            ' below can recreate them without duplicates.
            selZusatz = "ReferenzStatus=" & ModulProvision.typReferenzStatus.stornobuchung
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then
                Exit Function
            End If

            ' Reversals are created only in the run whose range contains the contract's actual end
            ' date; the range is half-open, so an end date equal to bis belongs to the next run.
            Dim vertragsAblauf As Date? = vertrag.getEchterVertragsAblauf()
            If Not vertragsAblauf Is Nothing Then
                If vertragsAblauf >= von And vertragsAblauf < bis Then
                    Dim definBuchungen As ClassObjektDefinition
                    Dim selZusatzB As String
                    Dim buchungen As ClassObjektRecordset
                    Dim buchung As ClassObjektRecord

                    definBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturBuchungenBasis, True)
                    ' Selects this contract's bookings that reach past the end date and that are
                    ' not reversal or reserve rows themselves. This keeps a reversal from being
                    ' reversed again.
                    selZusatzB = "IDVertrag='" & vertrag.actID & "' AND bisZeitraum>" & ModulSql.sqlDateKonst(vertragsAblauf) & " AND (ReferenzStatus IS NULL OR NOT ReferenzStatus IN (" & ModulProvision.typReferenzStatus.stornobuchung & "," & ModulProvision.typReferenzStatus.stornoreserve & "))"
                    buchungen = provisionsabrechnung.actApplikation.loadRecords(definBuchungen, "*", selZusatzB)
                    If buchungen Is Nothing Then Exit Function

                    ' Each selected booking gets its own pro-rata reversal; any failure stops the
                    ' contract with False.
                    For Each buchung In buchungen
                        If checkStorno(provisionsabrechnung, buchung, vertrag, vorgang) = False Then Exit Function
                    Next
                End If
            End If

' Early successful exits (no option, note written) jump here so that they also return True.
insertBuchungenEnd:
            insertVertragsBuchungen = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Creates AP bookings in two independent parts: the regular booking when the AP start date
    ''' lies in [von, bis), and an increase booking when a premium adjustment or dynamic increase
    ''' lies in [von, bis). It returns typOk, or passes on the first typProblem/typError from a
    ''' sub-step, with the problem text and the formula id set by reference.
    ''' </summary>
    Private Function insertAP(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal vertrag As ClassVertrag, ByVal von As Date, ByVal bis As Date, ByRef problem As String, ByVal vorgang As String, ByRef IDAgenturFormel As String) As ModulProvision.typAgenturProvErg
        Dim agenturFormel As ClassAgenturFormel = Nothing
        Dim problemIDVU As String = ""
        Dim hauptBerechnung As ClassHauptberechnung = Nothing
        Dim provBeginn As Date?
        Dim selZusatz As String

        insertAP = ModulProvision.typAgenturProvErg.typError
        Try

            IDAgenturFormel = ""

            'Alle noch nicht ausgeglichenen AP-Buchungen ohne IDReferenzBuchung löschen
            selZusatz = "art=" & ModulProvision.typProvisionsArt.AP & " AND IDReferenzBuchung is null"
            ' The subquery keeps AP rows that are already referenced by at least one booking of
            ' the object id in the literal. Only AP rows with no such reference are deleted and
            ' rebuilt.
            selZusatz = selZusatz & " AND (SELECT COUNT(system_ID) FROM Data_Buchungen AS Referenzen WHERE Referenzen.IDReferenzBuchung=Data_Buchungen.system_ID AND system_idObject='05862626-e4bb-41e2-9cfb-8bdd62a6744f')=0"
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function

            'Normale AP-Buchungen
            provBeginn = vertrag.getProvBeginnAP()
            If Not provBeginn Is Nothing Then
                ' The regular AP booking depends only on the AP start date; outside the range,
                ' this part is skipped and only the increase part below runs.
                If provBeginn >= von And provBeginn < bis Then
                    ' The lookup fills agenturFormel, the settlement id and hauptBerechnung by
                    ' reference, and insertAPSollBuchungen below uses them.
                    insertAP = getAgenturFormelAndBetrag(provisionsabrechnung, ModulProvision.typProvisionsArt.AP, vertrag, provBeginn.Value, agenturFormel, problemIDVU, hauptBerechnung, problem)
                    Select Case insertAP
                        Case ModulProvision.typAgenturProvErg.typOk
                        Case Else
                            Exit Function
                    End Select

                    ' Without a formula no booking can be written, so this part ends quietly and
                    ' still counts as success.
                    If Not agenturFormel Is Nothing Then
                        IDAgenturFormel = agenturFormel.actID
                        insertAP = insertAPSollBuchungen(hauptBerechnung, provisionsabrechnung, vertrag, agenturFormel, problem, vorgang, problemIDVU, provBeginn.Value, "", ModulProvision.typReferenzStatus.leer)
                        Select Case insertAP
                            Case ModulProvision.typAgenturProvErg.typOk
                            Case Else
                                Exit Function
                        End Select
                    End If
                End If
            End If

            'Folge-AP-Buchungen durch Beitragsanpassungen
            selZusatz = "art=" & ModulProvision.typProvisionsArt.AP & " AND referenzStatus=" & ModulProvision.typReferenzStatus.erhöhung
            ' Earlier increase AP rows are removed before any are rebuilt, so a withdrawn increase
            ' leaves no booking behind.
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function

            ' Cleared so that an increase problem does not report the formula of the regular part.
            IDAgenturFormel = ""
            If Not vertrag.actErhöhungsdatum Is Nothing Then
                If vertrag.actErhöhungsdatum >= von And vertrag.actErhöhungsdatum < bis Then
                    ' Only these two status texts create an increase booking; under Option Compare
                    ' Text the comparison ignores case.
                    If vertrag.actErhöhungsstatus = "Beitragsanpassung" Or vertrag.actErhöhungsstatus = "Dynamik" Then
                        ' The formula and amount are looked up again at the increase date, so a
                        ' formula valid at that date is used, not the one from the start date.
                        insertAP = getAgenturFormelAndBetrag(provisionsabrechnung, ModulProvision.typProvisionsArt.AP, vertrag, vertrag.actErhöhungsdatum.Value, agenturFormel, problemIDVU, hauptBerechnung, problem)
                        Select Case insertAP
                            Case ModulProvision.typAgenturProvErg.typOk
                            Case Else
                                Exit Function
                        End Select

                        If Not agenturFormel Is Nothing Then
                            Dim erhBuchung As ClassObjektRecord = Nothing
                            Dim definBuchung As ClassObjektDefinition
                            Dim IDReferenzBuchung As String = ""
                            Dim erhöhungsBerechnung As ClassBerechnung
                            definBuchung = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturBuchungenBasis, True)
                            ' Finds the base AP row whose period covers the increase date and
                            ' whose stored premium level is missing or lower than the current one.
                            ' Its id becomes the reference of the increase booking; if no row
                            ' matches, the reference stays empty.
                            selZusatz = "IDVertrag='" & vertrag.actID & "' AND art=" & ModulProvision.typProvisionsArt.AP & " AND IDReferenzBuchung is null AND vonZeitraum<=" & ModulSql.sqlDateKonst(vertrag.actErhöhungsdatum.Value) & " AND bisZeitraum>" & ModulSql.sqlDateKonst(vertrag.actErhöhungsdatum.Value) & " AND (Beitragsstand IS NULL OR Beitragsstand<" & ModulSql.objToSqlConst(vertrag.getBeitragsStand(), ModulDatentypen.dbFeldTyp.typWährung) & ")"
                            If provisionsabrechnung.actApplikation.loadRecordSel(erhBuchung, definBuchung, "system_ID", selZusatz) = False Then Exit Function
                            If Not erhBuchung Is Nothing Then
                                IDReferenzBuchung = erhBuchung.actIDInstanz
                            End If
                            IDAgenturFormel = agenturFormel.actID
                            'Betrag anteilig für die Erhöhung berechnen
                            erhöhungsBerechnung = New ClassBerechnung((vertrag.actJahresNettoBeitrag), "Erhöhungsanteil berechnen", "Jahresnettobeitrag")
                            erhöhungsBerechnung.subtract(vertrag.actJahresNettobeitragAlt, "Erhöhungsbetrag")
                            erhöhungsBerechnung.div(vertrag.actJahresNettoBeitrag, "Erhöhungsanteil")
                            ' The sub-calculation is multiplied into the main calculation, which
                            ' then holds only the increase part; the share itself is also passed
                            ' on as erhöhungsAnteil for the intermediary split.
                            hauptBerechnung.mulUnterberechnung(erhöhungsBerechnung, "Erhöhungsanteil")
                            insertAP = insertAPSollBuchungen(hauptBerechnung, provisionsabrechnung, vertrag, agenturFormel, problem, vorgang, problemIDVU, vertrag.actErhöhungsdatum.Value, vertrag.actErhöhungsstatus, ModulProvision.typReferenzStatus.erhöhung, IDReferenzBuchung, erhöhungsBerechnung.getBetrag)
                            Select Case insertAP
                                Case ModulProvision.typAgenturProvErg.typOk
                                Case Else
                                    Exit Function
                            End Select
                        End If
                    End If
                End If
            End If

            ' Reached only when both parts either produced typOk or were skipped.
            insertAP = ModulProvision.typAgenturProvErg.typOk

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds BP bookings from the later of the BP start and the end of already realised
    ''' bookings, up to the earlier of bis and the BP end. When the contract has an increase, it
    ''' also rebuilds increase bookings for each base period after the increase takes effect. The
    ''' art parameter is not used; BP is passed explicitly to every call.
    ''' </summary>
    Private Function insertBP(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal art As ModulProvision.typProvisionsArt, ByVal vertrag As ClassVertrag, ByVal von As Date, ByVal bis As Date, ByRef problem As String, ByVal vorgang As String, ByRef IDAgenturFormel As String) As ModulProvision.typAgenturProvErg
        Dim problemIDVU As String = ""
        Dim provAblauf As Date?
        Dim agenturFormel As ClassAgenturFormel = Nothing
        Dim provBeginn As Date
        Dim provBis As Date
        Dim definAblauf As ClassObjektDefinition
        Dim selZusatz As String
        Dim maxBis As Date?
        Dim definBuchungen As ClassObjektDefinition
        Dim buchungen As ClassObjektRecordset
        Dim buchung As ClassObjektRecord = Nothing
        Dim erhBis As Date?
        Dim IDReferenzBuchung As String

        erhBis = Nothing
        insertBP = ModulProvision.typAgenturProvErg.typError
        Try

            IDAgenturFormel = ""
            ' The realised-bookings definition supplies the date up to which BP has already been
            ' booked; those periods are not regenerated.
            definAblauf = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturIstBuchungen, True)
            If definAblauf Is Nothing Then Exit Function

            'Alle bestehenden Folgebuchungen für den Vertrag löschen, die später liegen als die vorhandenen Basisbuchungen
            selZusatz = "IDVertrag='" & vertrag.actID & "' AND art=" & ModulProvision.typProvisionsArt.BP
            ' maxBis is the latest period end that ModulBuchungen.getMaxBisZeitraum finds among
            ' this contract's BP rows in the realised definition; Nothing means there are none.
            maxBis = ModulBuchungen.getMaxBisZeitraum(provisionsabrechnung.actApplikation, definAblauf, selZusatz)

            selZusatz = "art=" & ModulProvision.typProvisionsArt.BP
            ' With no realised BP rows, the date condition is left out and every BP row of the
            ' contract in the generated definition is deleted.
            If Not maxBis Is Nothing Then
                selZusatz = selZusatz & " AND vonZeitraum>=" & ModulSql.sqlDateKonst(maxBis)
            End If
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function

            provAblauf = vertrag.getProvAblaufBP

            ' BP is skipped when the contract's default payment mode is at or below wieVertragBP
            ' (except Einmalbetrag), or when the range starts on or after the BP end. If
            ' provAblauf is Nothing, the date comparison yields Nothing, which counts as False, so
            ' only the payment-mode test decides.
            If (vertrag.actZWDefault <= ModulProvision.typZahlungsweise.wieVertragBP And Not vertrag.actZWDefault = ModulProvision.typZahlungsweise.Einmalbetrag) Or von >= provAblauf Then
                insertBP = ModulProvision.typAgenturProvErg.typOk : Exit Function
            End If

            ' Only the formula is needed here (inclBerechnung False), so its start month can shift
            ' the BP start; amounts are computed per period later.
            insertBP = getAgenturFormelAndBetrag(provisionsabrechnung, ModulProvision.typProvisionsArt.BP, vertrag, vertrag.getProvBeginnBP().Value, agenturFormel, problemIDVU, Nothing, problem, False)
            Select Case insertBP
                Case ModulProvision.typAgenturProvErg.typOk
                Case Else
                    Exit Function
            End Select

            'BP-Buchungen pro Agentur-Formel bestimmen
            If agenturFormel Is Nothing Then
                ' The formula's start month is passed to the contract so that the BP start is
                ' moved accordingly; without a formula, the contract's own BP start is used.
                provBeginn = vertrag.getProvBeginnBP()
            Else
                provBeginn = vertrag.getProvBeginnBP(agenturFormel.actAbMonat)
            End If
            If Not maxBis Is Nothing Then
                ' Example: BP start 2023-01-01 and realised bookings up to 2024-04-01 give a new
                ' start of 2024-04-01, so periods already booked are not produced twice.
                If maxBis > provBeginn Then provBeginn = maxBis
            End If

            ' provBis is the earlier of bis and the BP end date.
            provBis = bis
            If Not provAblauf Is Nothing Then
                If provBis > provAblauf Then
                    provBis = provAblauf
                End If
            End If

            ' With an increase, erhBis marks when the higher commission applies: regular periods
            ' that start before it are reduced to the old premium, and increase bookings are built
            ' from it onwards.
            If vertrag.isErhöhung Then
                'Statt der ersten Buchung - Buchungen zeitraumweise anlegen und auf 2. Agentur ggfs. Erhöhung einbeziehen
                insertBP = getAgenturFormelAndBetrag(provisionsabrechnung, ModulProvision.typProvisionsArt.BP, vertrag, vertrag.actErhöhungsdatum.Value, agenturFormel, problemIDVU, Nothing, problem, False)
                Select Case insertBP
                    Case ModulProvision.typAgenturProvErg.typOk
                    Case Else
                        Exit Function
                End Select
                If Not agenturFormel Is Nothing Then
                    ' Example: increase date 2024-03-01 and a formula value of 3 for the increase
                    ' start month give 2024-03-01 plus 2 months = 2024-05-01.
                    erhBis = vertrag.actErhöhungsdatum.Value.AddMonths(agenturFormel.actErhöhungAbMonat - 1)
                Else
                    erhBis = vertrag.actErhöhungsdatum.Value
                End If
            End If
            ' Periods are walked from provBeginn, but only those starting on or after von are
            ' written; erhBis is passed so that regular amounts before the increase use the old
            ' premium.
            insertBP = insertBPSollBuchungen(provisionsabrechnung, False, provBeginn, von, provBis, vertrag, vorgang, problem, IDAgenturFormel, "", ModulProvision.typReferenzStatus.leer, erhBis)
            Select Case insertBP
                Case ModulProvision.typAgenturProvErg.typOk
                Case Else
                    Exit Function
            End Select


            'Folgebuchungen einfügen durch Beitragsanpassungen
            selZusatz = "art=" & ModulProvision.typProvisionsArt.BP & " AND referenzStatus=" & ModulProvision.typReferenzStatus.erhöhung
            ' Earlier BP increase rows are deleted on every run, even when no increase applies
            ' now.
            If deleteAgenturSollBuchungen(provisionsabrechnung.actApplikation, vertrag, selZusatz) = False Then Exit Function

            If vertrag.isErhöhung AndAlso Not erhBis Is Nothing Then
                ' Increase bookings are rebuilt only when the increase takes effect on or after
                ' the range start.
                If erhBis >= von Then
                    'Alle BP-Erhöhungsbuchungen regenerieren und ggfs. Betragen anpassen bzw. neue hinzufügen
                    definBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturBuchungenBasis, True)
                    If definBuchungen Is Nothing Then Exit Function
                    ' Selects unreferenced base BP rows that end after erhBis and still carry a
                    ' missing or lower premium level; only their two period columns are read.
                    selZusatz = "IDVertrag='" & vertrag.actID & "' AND art=" & ModulProvision.typProvisionsArt.BP & " AND IDReferenzBuchung is null AND bisZeitraum>" & ModulSql.sqlDateKonst(erhBis.Value) & " AND (Beitragsstand IS NULL OR Beitragsstand<" & ModulSql.objToSqlConst(vertrag.getBeitragsStand(), ModulDatentypen.dbFeldTyp.typWährung) & ")"
                    buchungen = provisionsabrechnung.actApplikation.loadRecords(definBuchungen, "vonZeitraum,bisZeitraum", selZusatz, "VonZeitraum", 0, True)
                    If buchungen Is Nothing Then Exit Function
                    For Each buchung In buchungen
                        ' Each increase booking ends with its base period, capped at the BP end
                        ' date.
                        provBis = buchung.getValue("bisZeitraum")
                        If Not provAblauf Is Nothing Then
                            If provBis > provAblauf Then
                                provBis = provAblauf
                            End If
                        End If
                        IDReferenzBuchung = buchung.actIDInstanz
                        ' The period walk starts at erhBis, but writing begins at the base row's
                        ' own start. With flagErhöhung True, each amount is the increase share,
                        ' referenced to its base row with status erhöhung.
                        insertBP = insertBPSollBuchungen(provisionsabrechnung, True, erhBis.Value, buchung.getValue("vonZeitraum"), provBis, vertrag, vorgang, problem, IDAgenturFormel, IDReferenzBuchung, ModulProvision.typReferenzStatus.erhöhung, Nothing)
                        Select Case insertBP
                            Case ModulProvision.typAgenturProvErg.typOk
                            Case Else
                                Exit Function
                        End Select
                    Next
                End If
            End If

            ' Reached when the regular periods and all increase periods were written, or when
            ' there was nothing to write.
            insertBP = ModulProvision.typAgenturProvErg.typOk

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Walks payment periods from vonBuchung up to maxBis and writes one BP booking for each period
    ''' that starts on or after von. The formula and amount are looked up again for every period
    ''' start, so formula changes over time take effect. The period end comes from getEndeZW, which
    ''' returns a date strictly after its start, so the loop advances each time; the end is capped
    ''' at the BP end date.
    ''' </summary>
    Private Function insertBPSollBuchungen(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal flagErhöhung As Boolean, ByVal vonBuchung As Date, ByVal von As Date, ByVal maxBis As Date, ByVal vertrag As ClassVertrag, ByVal vorgang As String, ByRef problem As String, ByRef IDAgenturFormel As String, ByVal IDReferenzBuchung As String,
                                       ByVal referenzStatus As ModulProvision.typReferenzStatus, ByVal erhöhungsdatum As Date?) As ModulProvision.typAgenturProvErg
        Dim provisionszeitraumBis As Date?
        Dim agenturFormel As ClassAgenturFormel = Nothing
        Dim problemIDVU As String = ""
        Dim hauptBerechnung As ClassHauptberechnung = Nothing
        Dim hauptFälligkeit As String
        Dim zw As ModulProvision.typZahlungsweise
        Dim provAblauf As Date?
        insertBPSollBuchungen = ModulProvision.typAgenturProvErg.typError

        Try

            Do While vonBuchung < maxBis

                ' hauptBerechnung is replaced by reference with the amount for this period start;
                ' insertBPSollBuchung scales it down to the period.
                Select Case getAgenturFormelAndBetrag(provisionsabrechnung, ModulProvision.typProvisionsArt.BP, vertrag, vonBuchung, agenturFormel, problemIDVU, hauptBerechnung, problem)
                    Case ModulProvision.typAgenturProvErg.typOk
                    Case Else
                        Exit Function
                End Select
                ' Without a formula, the contract's default payment mode and main due date set the
                ' period length.
                If agenturFormel Is Nothing Then
                    'Bis-Zeitraum beim vollen Beitragssatz ermitteln
                    provisionszeitraumBis = getEndeZW(vertrag, vonBuchung, vertrag.actZWDefault, vertrag.actHauptfälligkeitDefault)
                    If provisionszeitraumBis Is Nothing Then
                        ' A period end of Nothing (for example, payment mode at or below
                        ' wieVertragBP) stops the walk with a problem; bookings already written in
                        ' earlier iterations remain.
                        problem = "Bis-Zeitraum kann nicht bestimmt werden (Zahlungsweise kontrollieren)" : insertBPSollBuchungen = ModulProvision.typAgenturProvErg.typProblem : Exit Function
                    End If
                Else
                    'Zahlungsweise aus AgenturFormel holen
                    IDAgenturFormel = agenturFormel.actID
                    ' With a formula, its payment mode and due date for the contract override the
                    ' contract defaults.
                    zw = agenturFormel.getZW(vertrag)
                    hauptFälligkeit = agenturFormel.getHauptfälligkeitBP(vertrag)
                    provisionszeitraumBis = getEndeZW(vertrag, vonBuchung, zw, hauptFälligkeit)

                    If provisionszeitraumBis Is Nothing Then
                        problem = "Bis-Zeitraum kann nicht bestimmt werden (Zahlungsweise kontrollieren)" : insertBPSollBuchungen = ModulProvision.typAgenturProvErg.typProblem : Exit Function
                    End If
                End If

                provAblauf = vertrag.getProvAblaufBP
                If Not provAblauf Is Nothing Then
                    ' Capping at the BP end makes the last period shorter, and the pro-rata
                    ' scaling reduces its amount accordingly.
                    If provisionszeitraumBis > provAblauf Then
                        provisionszeitraumBis = provAblauf
                    End If
                End If

                ' Example: quarterly periods from 2024-01-01 with von = 2024-04-01 skip the
                ' January–April period and write April–July onward; skipped periods still move
                ' vonBuchung forward.
                If vonBuchung >= von Then
                    Select Case insertBPSollBuchung(provisionsabrechnung, flagErhöhung, vertrag, agenturFormel, problemIDVU, hauptBerechnung, vonBuchung, provisionszeitraumBis, vorgang, problem, IDReferenzBuchung, referenzStatus, erhöhungsdatum)
                        Case ModulProvision.typAgenturProvErg.typOk
                        Case Else
                            Exit Function
                    End Select
                End If

                ' The next period starts exactly where this one ended, so the periods fit together
                ' without gaps.
                vonBuchung = provisionszeitraumBis
            Loop

            insertBPSollBuchungen = ModulProvision.typAgenturProvErg.typOk

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes one BP booking: it gets the intermediary split (unless the run is limited), scales
    ''' the amount to the period, adjusts it for premium increases, rounds it, and inserts it. It
    ''' returns typProblem when no split can be found, and typError when the insert gives no record.
    ''' </summary>
    Private Function insertBPSollBuchung(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal flagErhöhung As Boolean, ByVal vertrag As ClassVertrag, ByVal agenturFormel As ClassAgenturFormel, ByVal IDVUAbrechnung As String, ByVal hauptBerechnung As ClassHauptberechnung, ByVal vonBuchung As Date, ByVal bisBuchung As Date, ByVal vorgang As String, ByRef problem As String, ByVal IDReferenzBuchung As String, ByVal referenzStatus As ModulProvision.typReferenzStatus, ByVal erhöhungsdatum As Date?) As ModulProvision.typAgenturProvErg
        Dim aufteilung As ClassVermittlerAufteilung = Nothing
        Dim agenturBuchung As ClassObjektRecord
        Dim buchungsInfo As String
        insertBPSollBuchung = ModulProvision.typAgenturProvErg.typError

        Try
            If provisionsabrechnung.actIsLimited = False Then
                ' The split is computed on the amount before period scaling, because getBetrag is
                ' read before getProvisionZeitraum changes the calculation.
                aufteilung = ModulAufteilung.getAufteilung(provisionsabrechnung, vertrag, ModulProvision.typProvisionsArt.BP, IDVUAbrechnung, hauptBerechnung.getBetrag(), agenturFormel.actBeteiligungsAbrechnung, vonBuchung, agenturFormel.actVermittlerMehrAls100ProzentErlaubt, problem)

                If aufteilung Is Nothing Then
                    ' A problem text set by getAufteilung is kept; the generic text is used only
                    ' when it left none.
                    If problem = "" Then problem = "Problem bei der Bestimmung der Vermittler-BP-Aufteilung"
                    insertBPSollBuchung = ModulProvision.typAgenturProvErg.typProblem
                    Exit Function
                End If
            End If

            ' Turns the amount into the share for vonBuchung–bisBuchung (months/12 or days/365).
            getProvisionZeitraum(hauptBerechnung, vonBuchung, bisBuchung)
            If flagErhöhung Then
                'Bei Erhöhungsbuchung Betrag anteilig berechnen
                hauptBerechnung.mulDiv(vertrag.actJahresNettoBeitrag - vertrag.actJahresNettobeitragAlt, vertrag.actJahresNettoBeitrag, "Erhöhungsanteil")
                buchungsInfo = vertrag.actErhöhungsstatus
            Else
                If Not erhöhungsdatum Is Nothing Then
                    ' A regular period that starts before the increase takes effect is multiplied
                    ' by old/new, for example 1000/1200, so it reflects the old premium; periods
                    ' starting at or after that date keep the full amount.
                    If erhöhungsdatum > vonBuchung Then
                        'Ab der ersten Erhöhung nur noch Original-Jahres-Nettobeitrag verwenden, da die Provision sich erst zur Erhöhung ändert 
                        hauptBerechnung.mulDiv(vertrag.actJahresNettobeitragAlt, vertrag.actJahresNettoBeitrag, "Provision vor Beitragsanpassung")
                    End If
                End If
                buchungsInfo = ""
            End If
            ' Rounding happens once, after all multiplications, so intermediate results keep full
            ' precision.
            hauptBerechnung.runden()
            ' The formula id, reference id and status travel with the row; later runs use the
            ' status to find and delete increase rows.
            agenturBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, vonBuchung, bisBuchung, ModulProvision.typProvisionsArt.BP, hauptBerechnung.getBetrag(), Nothing, buchungsInfo, hauptBerechnung.getInfo(), True, agenturFormel.actID, IDReferenzBuchung, referenzStatus, 0, aufteilung, vorgang)

            If agenturBuchung Is Nothing Then Exit Function
            insertBPSollBuchung = ModulProvision.typAgenturProvErg.typOk

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Finds the agency formula for AP or BP. A formula id stored on the contract is loaded
    ''' directly; otherwise a filter search through ModulProvision.findFormel is run. It returns
    ''' FormelGefunden only after agenturFormel has been created; every other result leaves
    ''' agenturFormel as Nothing and IDVUAbrechnung empty.
    ''' </summary>
    Public Function getAgenturFormel(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal art As ModulProvision.typProvisionsArt, ByVal vertrag As ClassVertrag, ByVal formelFilter As String, ByRef agenturFormel As ClassAgenturFormel, ByRef IDVUAbrechnung As String) As ModulProvision.typFormelSuche
        Dim agenturFormelRecord As ClassObjektRecord = Nothing
        getAgenturFormel = ModulProvision.typFormelSuche.Fehler

        Try
            ' The reference outputs are reset first, so callers never see values from an earlier
            ' call after a failed search.
            agenturFormel = Nothing
            IDVUAbrechnung = ""


            With provisionsabrechnung.actApplikation
                Dim IDFormel As String
                ' Only AP and BP have a contract-level formula id; other types go straight to the
                ' filter search.
                Select Case art
                    Case ModulProvision.typProvisionsArt.AP
                        IDFormel = vertrag.actIDAgenturFormelAP
                    Case ModulProvision.typProvisionsArt.BP
                        IDFormel = vertrag.actIDAgenturFormelBP
                    Case Else
                        IDFormel = ""
                End Select


                If Not IDFormel = "" Then
                    Dim definFormel As ClassObjektDefinition = ModulProvision.getDefAgenturFormel(provisionsabrechnung.actApplikation, art)
                    'Zuordnung ist der Formel direkt zugeordnet...
                    If Not .loadRecordSel(agenturFormelRecord, definFormel, "*", "system_ID='" & IDFormel & "'") Then
                        Exit Function
                    Else
                        If agenturFormelRecord Is Nothing Then
                            'eigentlich könnte das nicht passieren...
                            getAgenturFormel = ModulProvision.typFormelSuche.UngültigeVertragsFormel
                            Exit Function
                        End If
                    End If
                Else

                    'Agentur-Formel über Filter suchen
                    getAgenturFormel = ModulProvision.findFormel(provisionsabrechnung.actApplikation, False, False, art, vertrag, formelFilter, agenturFormelRecord, False)
                    If Not getAgenturFormel = ModulProvision.typFormelSuche.FormelGefunden Then
                        Exit Function
                    End If

                End If


                'typFormelSuche.FormelGefunden
                agenturFormel = New ClassAgenturFormel(agenturFormelRecord)
                ' The formula's own settlement id overrides the contract's insurer id; the
                ' contract's id is used only when the formula's is empty.
                If Not agenturFormel.actIDVUAbrechnung = "" Then
                    IDVUAbrechnung = agenturFormel.actIDVUAbrechnung
                Else
                    IDVUAbrechnung = vertrag.actIDVU
                End If
                getAgenturFormel = ModulProvision.typFormelSuche.FormelGefunden

            End With
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Combines three steps into one Ok/Problem/Error result: build the contract filter for
    ''' vonZeitraum, find the formula, and optionally compute the amount. Formula search failures
    ''' become typProblem with a message from ModulProvision.getFormelError; only an internal Fehler
    ''' becomes typError. When inclBerechnung is False, hauptBerechnung is not assigned and keeps
    ''' whatever the caller passed.
    ''' </summary>
    Public Function getAgenturFormelAndBetrag(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal art As ModulProvision.typProvisionsArt, ByVal vertrag As ClassVertrag, ByVal vonZeitraum As Date, ByRef agenturFormel As ClassAgenturFormel, ByRef IDVUAbrechnung As String, ByRef hauptBerechnung As ClassHauptberechnung, ByRef problem As String, Optional ByVal inclBerechnung As Boolean = True) As ModulProvision.typAgenturProvErg
        Dim formelSuche As ModulProvision.typFormelSuche
        Dim agenturFormelFilter As String = ""

        getAgenturFormelAndBetrag = ModulProvision.typAgenturProvErg.typError
        Try
            ' The filter is built for vonZeitraum, so the formula search runs against that date.
            getAgenturFormelAndBetrag = getAgenturFormelFilter(provisionsabrechnung, vertrag, vonZeitraum, agenturFormelFilter, problem)
            Select Case getAgenturFormelAndBetrag
                Case ModulProvision.typAgenturProvErg.typOk
                Case Else
                    Exit Function
            End Select


            formelSuche = getAgenturFormel(provisionsabrechnung, art, vertrag, agenturFormelFilter, agenturFormel, IDVUAbrechnung)
            Select Case formelSuche
                Case ModulProvision.typFormelSuche.Fehler
                    Exit Function
                ' These search results, and KeineFormelnHinterlegt below, are treated as data
                ' problems: the caller writes a note and continues.
                Case ModulProvision.typFormelSuche.UngültigesTariffeld, ModulProvision.typFormelSuche.KeinePassendeFormel, ModulProvision.typFormelSuche.MehrereZutreffendeFormeln, ModulProvision.typFormelSuche.UngültigeVertragsFormel
                    problem = ModulProvision.getFormelError(formelSuche, True)
                    getAgenturFormelAndBetrag = ModulProvision.typAgenturProvErg.typProblem
                    Exit Function
                Case ModulProvision.typFormelSuche.KeineFormelnHinterlegt
                    problem = ModulProvision.getFormelError(formelSuche, True)
                    getAgenturFormelAndBetrag = ModulProvision.typAgenturProvErg.typProblem
                    Exit Function
                ' FormelGefunden and any result not listed above reach the amount step.
                Case Else
                    If inclBerechnung Then
                        ' The contract computes the amount for the found formula at vonZeitraum;
                        ' Nothing is reported as a problem, with a generic text if the contract
                        ' gave none.
                        hauptBerechnung = vertrag.calcAgenturJProvGesamt(agenturFormel, problem, vonZeitraum)
                        If hauptBerechnung Is Nothing Then
                            If problem = "" Then problem = "Problem bei der Berechnung der Agentur-Provision"
                            getAgenturFormelAndBetrag = ModulProvision.typAgenturProvErg.typProblem
                            Exit Function
                        End If
                    End If
            End Select


            getAgenturFormelAndBetrag = ModulProvision.typAgenturProvErg.typOk
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Extends getAgenturFormelAndBetrag with values needed for a split. It returns the reserve
    ''' months for AP, a period end when the caller gave none, the unscaled amount in agenturProv,
    ''' and the formula's participation mode; hauptBerechnung is then scaled to the period. A
    ''' typProblem from the base lookup matches no case, so the function still returns typOk with
    ''' the problem text set and these extra steps skipped.
    ''' </summary>
    Public Function getAgenturFormelAndBetragEx(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal art As ModulProvision.typProvisionsArt, ByVal vertrag As ClassVertrag, ByVal vonZeitraum As Date, ByRef bisZeitraum As Date?, ByRef agenturFormel As ClassAgenturFormel, ByRef IDVUAbrechnung As String, ByRef hauptBerechnung As ClassHauptberechnung, ByRef agenturProv As Double, ByRef beteiligung As ModulProvision.typeBeteiligungsAbrechnung, ByRef srMonate As Integer, ByRef problem As String) As ModulProvision.typAgenturProvErg
        getAgenturFormelAndBetragEx = ModulProvision.typAgenturProvErg.typError

        Try
            Select Case getAgenturFormelAndBetrag(provisionsabrechnung, art, vertrag, vonZeitraum, agenturFormel, IDVUAbrechnung, hauptBerechnung, problem, True)
                Case ModulProvision.typAgenturProvErg.typError
                    Exit Function
                Case ModulProvision.typAgenturProvErg.typOk
                    If Not agenturFormel Is Nothing Then
                        If art = ModulProvision.typProvisionsArt.AP Then
                            ' Invalid reserve-period text on the formula makes the whole result a
                            ' problem.
                            If getSRMonate(agenturFormel.actStornohaftungszeit, vertrag.actLaufzeitMonate, srMonate, problem) = False Then
                                getAgenturFormelAndBetragEx = ModulProvision.typAgenturProvErg.typProblem
                                Exit Function
                            End If
                        End If
                        If bisZeitraum Is Nothing Then
                            Select Case art
                                Case ModulProvision.typProvisionsArt.AP, ModulProvision.typProvisionsArt.Einmalprovision
                                    ' Example: start 2024-03-01 with srMonate 24 gives 2026-03-01.
                                    ' With srMonate 0 the end equals the start, so the month-based
                                    ' scaling below sets the amount to 0.
                                    bisZeitraum = vonZeitraum.AddMonths(srMonate)
                                Case ModulProvision.typProvisionsArt.BP
                                    Dim zw As ModulProvision.typZahlungsweise
                                    Dim hauptfälligkeit As String
                                    zw = agenturFormel.getZW(vertrag)
                                    hauptfälligkeit = agenturFormel.getHauptfälligkeitBP(vertrag)
                                    ' For BP the end is the end of the first payment period, which
                                    ' can be Nothing for modes at or below wieVertragBP; then no
                                    ' scaling happens.
                                    bisZeitraum = getEndeZW(vertrag, vonZeitraum, zw, hauptfälligkeit)
                            End Select
                        End If

                        ' agenturProv is read before getProvisionZeitraum runs, so it holds the
                        ' unscaled amount while hauptBerechnung ends up scaled.
                        agenturProv = hauptBerechnung.getBetrag()
                        beteiligung = agenturFormel.actBeteiligungsAbrechnung

                        'angepasste Provision...
                        If Not bisZeitraum Is Nothing Then
                            getProvisionZeitraum(hauptBerechnung, vonZeitraum, bisZeitraum.Value)
                        End If
                    End If
            End Select


            getAgenturFormelAndBetragEx = ModulProvision.typAgenturProvErg.typOk
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes AP bookings for one start date according to the formula's payment mode.
    ''' Single-payment modes give one booking over the reserve period, optionally split into a net
    ''' part and a storno-reserve part. Other modes give an optional immediate part plus equal
    ''' installments, each linked to the first booking. It returns typProblem for bad reserve or
    ''' installment settings or when no split is found.
    ''' </summary>
    Private Function insertAPSollBuchungen(ByVal hauptBerechnung As ClassHauptberechnung, ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal vertrag As ClassVertrag, ByVal agenturFormel As ClassAgenturFormel, ByRef problem As String, ByVal vorgang As String, ByVal IDVUAbrechnung As String, ByVal provBeginn As Date, ByVal buchungsInfo As String, ByVal referenzStatus As ModulProvision.typReferenzStatus, Optional ByVal IDReferenzBuchungErhöhung As String = "", Optional ByVal erhöhungsAnteil As Double = 0) As ModulProvision.typAgenturProvErg
        Dim aufteilung As ClassVermittlerAufteilung = Nothing
        Dim agenturBuchung As ClassObjektRecord
        Dim srMonate As Integer
        Dim ratenMonate As Integer
        Dim ratenAnzahl As Integer
        Dim ratenNr As Integer
        Dim provisionszeitraumBis As Date
        Dim IDReferenzBuchungErstVerteilung As String = ""
        insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typError

        Try
            ' srMonate sets the length of the booking period and the reserve date.
            If Not getSRMonate(agenturFormel.actStornohaftungszeit, vertrag.actLaufzeitMonate, srMonate, problem) Then
                insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typProblem : Exit Function
            End If

            If provisionsabrechnung.actIsLimited = False Then
                ' The increase share is passed so that the split can be computed for the increase
                ' part only; it is 0 for regular bookings.
                aufteilung = ModulAufteilung.getAufteilung(provisionsabrechnung, vertrag, ModulProvision.typProvisionsArt.AP, IDVUAbrechnung, hauptBerechnung.getBetrag(), agenturFormel.actBeteiligungsAbrechnung, provBeginn, agenturFormel.actVermittlerMehrAls100ProzentErlaubt, problem, srMonate, , erhöhungsAnteil)
                If aufteilung Is Nothing Then
                    If problem = "" Then problem = "Problem bei der Bestimmung der Vermittler-AP-Aufteilung"
                    insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typProblem
                    Exit Function
                End If
            End If


            ' This flag is passed only to the installment inserts, not to the single-payment or
            ' immediate-part inserts.
            Dim AP_Buchung As Boolean = False
            Dim zw As ModulProvision.typZahlungsweise = agenturFormel.getZW(vertrag)
            Select Case zw
                Case ModulProvision.typZahlungsweise.Einmalbetrag, ModulProvision.typZahlungsweise.wieVertragBP
                    Dim bisSR As Date = provBeginn.AddMonths(srMonate)
                    ' No reserve is split off when the formula's reserve percentage is 0, or when
                    ' there are no reserve months and booking a reserve without a liability period
                    ' is switched off.
                    If agenturFormel.actStornoreserve = 0 Or (srMonate = 0 And provisionsabrechnung.actSRBuchenOhneHaftungszeit = False) Then
                        hauptBerechnung.runden()
                        agenturBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, provBeginn, bisSR, ModulProvision.typProvisionsArt.AP, hauptBerechnung.getBetrag(), Nothing, buchungsInfo, hauptBerechnung.getInfo(), True, agenturFormel.actID, IDReferenzBuchungErhöhung, referenzStatus, , aufteilung, vorgang)
                        If agenturBuchung Is Nothing Then Exit Function
                    Else
                        ' Each part works on its own copy, so hauptBerechnung keeps the full
                        ' amount for the reserve part computed next.
                        Dim hauptBerechnungSR As New ClassBerechnung(hauptBerechnung)

                        '################################################################################################################################################################
                        '# Erstmal 'Basis-Buchung anteilig ergänzen
                        hauptBerechnungSR.calcProzente(100 - agenturFormel.actStornoreserve, "Betrag abzgl. Stornoreserve")
                        hauptBerechnungSR.runden()
                        agenturBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, provBeginn, bisSR, ModulProvision.typProvisionsArt.AP, hauptBerechnungSR.getBetrag(), Nothing, buchungsInfo, hauptBerechnungSR.actInfo, True, agenturFormel.actID, IDReferenzBuchungErhöhung, referenzStatus, , aufteilung, vorgang)
                        If agenturBuchung Is Nothing Then Exit Function


                        If agenturBuchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen Then
                            'Bei getPlusBetrag aufteilung ist nur insert-Aufrruf sonstr nix passiert
                            insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typOk
                            Exit Function
                        End If

                        Dim BPBuchung As ClassObjektRecord
                        '#################################################################################################################################################################################
                        '# Nun wird der Rest an Prov. als BP verbucht und in neues Buchungsobjekt BP/SR - Instanz eingetragen -> zum Start BP und SR auszahlen
                        hauptBerechnungSR = New ClassBerechnung(hauptBerechnung)
                        hauptBerechnungSR.calcProzente(agenturFormel.actStornoreserve, "Stornoreserve")
                        hauptBerechnungSR.runden()
                        ' The reserve row is placed on the fixed reserve account, references the
                        ' net booking and carries status stornoreserve; checkStorno finds it
                        ' through exactly this reference and status.
                        BPBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, bisSR, bisSR, ModulProvision.typProvisionsArt.AP, hauptBerechnungSR.getBetrag(), Nothing, buchungsInfo, hauptBerechnungSR.actInfo, True, agenturFormel.actID, agenturBuchung.actIDInstanz, ModulProvision.typReferenzStatus.stornoreserve, , aufteilung, vorgang, ModulProvision.IDKontoSRAgentur)
                        If BPBuchung Is Nothing Then Exit Function
                    End If
                Case Else
                    ' Installment modes need a distribution length in months; 0 is reported as a
                    ' problem before anything is written.
                    If agenturFormel.actRatenZeitraumMonate = 0 Then
                        problem = "Kein Zeitraum für AP-Ratenzahlweise eingetragen" : insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typProblem : Exit Function
                    End If

                    ratenMonate = ModulProvision.getZWMonate(zw)
                    ' The first installment period runs from provBeginn for one payment interval.
                    provisionszeitraumBis = provBeginn.AddMonths(ratenMonate)
                    ' Example: 1000 with an installment percentage of 60 books 400 at once for the
                    ' first interval; the remaining 600 is spread from the next interval on, and
                    ' those installments reference the immediate booking.
                    If Not agenturFormel.actRatenProzent = 100 Then
                        Dim hauptBerechnungDirekt As ClassHauptberechnung
                        hauptBerechnungDirekt = New ClassHauptberechnung(hauptBerechnung)
                        hauptBerechnungDirekt.calcProzente(100 - agenturFormel.actRatenProzent, "Direkt")
                        hauptBerechnungDirekt.runden()
                        agenturBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, provBeginn, provisionszeitraumBis, ModulProvision.typProvisionsArt.AP, hauptBerechnungDirekt.getBetrag(), Nothing, buchungsInfo, hauptBerechnungDirekt.getInfo(), True, agenturFormel.actID, IDReferenzBuchungErstVerteilung, referenzStatus, , aufteilung, vorgang)
                        If agenturBuchung Is Nothing Then Exit Function
                        If agenturBuchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen Then
                            'Bei getPlusBetrag aufteilung ist nur insert-Aufrruf sonstr nix passiert
                            insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typOk
                            Exit Function
                        End If
                        IDReferenzBuchungErstVerteilung = agenturBuchung.actIDInstanz
                        hauptBerechnung.calcProzente(agenturFormel.actRatenProzent, "Restbetrag")
                        provBeginn = provisionszeitraumBis
                    End If

                    ' Example: 12 months at quarterly intervals (3) gives 4 installments; 10
                    ' months quarterly gives Ceiling(3.33) = 4; 600 / 4 = 150 per installment.
                    ratenAnzahl = Math.Ceiling(agenturFormel.actRatenZeitraumMonate / ratenMonate)
                    hauptBerechnung.div(ratenAnzahl, "Ratierlicher Provisionsbetrag")
                    hauptBerechnung.runden()
                    For ratenNr = 1 To ratenAnzahl
                        provisionszeitraumBis = provBeginn.AddMonths(ratenMonate)
                        ' Once a first booking exists, every further installment gets status
                        ' folgebuchung and references it; without an immediate part, the first
                        ' installment keeps the status passed in and becomes the reference itself.
                        If Not IDReferenzBuchungErstVerteilung = "" Then referenzStatus = ModulProvision.typReferenzStatus.folgebuchung
                        agenturBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, provBeginn, provisionszeitraumBis, ModulProvision.typProvisionsArt.AP, hauptBerechnung.getBetrag(), Nothing, buchungsInfo, hauptBerechnung.getInfo(), True, agenturFormel.actID, IDReferenzBuchungErstVerteilung, referenzStatus, , aufteilung, vorgang, , AP_Buchung)
                        If agenturBuchung Is Nothing Then Exit Function
                        If IDReferenzBuchungErstVerteilung = "" Then IDReferenzBuchungErstVerteilung = agenturBuchung.actIDInstanz
                        If agenturBuchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen Then
                            'Bei getPlusBetrag aufteilung ist nur insert-Aufrruf sonstr nix passiert
                            insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typOk
                            Exit Function
                        End If
                        ' Installments follow each other without gaps, each one interval long.
                        provBeginn = provisionszeitraumBis
                    Next
            End Select


            insertAPSollBuchungen = ModulProvision.typAgenturProvErg.typOk
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try


    End Function

    ''' <summary>
    ''' Reverses the part of a booking that lies after the contract's actual end. For AP, any linked
    ''' storno-reserve row is added to the base, and the reserve and the intermediaries' reserve
    ''' rows are moved to the reversal date. It returns True when there is no end date or the
    ''' booking ends on or before it.
    ''' </summary>
    Private Function checkStorno(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal agenturBuchung As ClassObjektRecord, ByVal vertrag As ClassVertrag, ByVal vorgang As String) As Boolean
        Dim vertragsAblauf As Date?
        Dim vonBuchung As Date
        Dim bisBuchung As Date
        Dim buchungsTage As Integer
        Dim stornoTage As Integer
        Dim provisionsBerechnung As ClassHauptberechnung
        Dim provisionsArt As ModulProvision.typProvisionsArt
        Dim stornoAufteilung As ClassVermittlerAufteilung
        Dim IDVUAbrechnung As String
        Dim stornoBetrag As Double
        Dim definSR As ClassObjektDefinition
        Dim selZusatz As String
        Dim vorBuchung As ClassObjektRecord = Nothing
        Dim stornoBuchung As ClassObjektRecord
        Dim von As Date
        checkStorno = False

        Try

            vertragsAblauf = vertrag.getEchterVertragsAblauf()
            If vertragsAblauf Is Nothing Then checkStorno = True : Exit Function

            vonBuchung = agenturBuchung.getValue("vonZeitraum")
            bisBuchung = agenturBuchung.getValue("bisZeitraum")

            provisionsArt = agenturBuchung.getValue("art")
            IDVUAbrechnung = nzStr(agenturBuchung.getValue("IDVUAbrechnung"))
            stornoBetrag = getAgenturBetrag(agenturBuchung)

            ' Only bookings that end after the contract end need a reversal.
            If vertragsAblauf < bisBuchung Then
                provisionsBerechnung = New ClassHauptberechnung(stornoBetrag, "Stornobetrag berechnen", "Gesamt-Provision")
                If provisionsArt = ModulProvision.typProvisionsArt.AP Then
                    'ggfs. vorhandene SR-Buchung zur Reso mit einzurechnen
                    definSR = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektAgenturBuchungenBasis, True)
                    ' The reserve row is found through its reference to this booking and the
                    ' stornoreserve status set by insertAPSollBuchungen.
                    selZusatz = "IDReferenzbuchung='" & agenturBuchung.actIDInstanz & "' AND referenzStatus=" & ModulProvision.typReferenzStatus.stornoreserve
                    If provisionsabrechnung.actApplikation.loadRecordSel(vorBuchung, definSR, "*", selZusatz) = False Then Exit Function
                    If Not vorBuchung Is Nothing Then
                        provisionsBerechnung.add(getAgenturBetrag(vorBuchung), "SR-Betrag addieren")
                    End If
                End If

                ' The reversal starts at the later of the booking start and the contract end, so a
                ' contract ending before the booking started reverses the whole amount.
                If vertragsAblauf < vonBuchung Then
                    von = vonBuchung
                Else
                    von = vertragsAblauf
                End If

                'Aufteilung der zugrunde liegenden Buchung zur Berechnung des Storno-Anteils verwenden
                stornoAufteilung = getAufteilungFromBuchungen(vertrag, agenturBuchung)
                If stornoAufteilung Is Nothing Then Exit Function
                ' Example: booking 2024-01-01 to 2025-01-01 (366 days), contract end 2024-07-01
                ' gives stornoTage = -184, so 1000 becomes 1000 × -184/366 ≈ -502.73 before
                ' rounding.
                buchungsTage = (bisBuchung - vonBuchung).Days
                stornoTage = 0 - (bisBuchung - von).Days
                provisionsBerechnung.mulDiv(stornoTage, buchungsTage, "Storno-Anteil")
                provisionsBerechnung.runden()

                ' The reversal references the original booking and carries status stornobuchung,
                ' so insertVertragsBuchungen can delete and recreate it on the next run.
                stornoBuchung = ModulBuchungen.insertAgenturBuchung(provisionsabrechnung, vertrag, IDVUAbrechnung, von, bisBuchung, provisionsArt, provisionsBerechnung.getBetrag(), Nothing, "", provisionsBerechnung.getInfo(), True, "", agenturBuchung.actIDInstanz, ModulProvision.typReferenzStatus.stornobuchung, , stornoAufteilung, vorgang)
                If stornoBuchung Is Nothing Then Exit Function

                If srVermittlerVordatieren(provisionsabrechnung, agenturBuchung, von) = False Then Exit Function

                ' The reserve row becomes a zero-length row on the reversal date; only realised
                ' rows also get a booking date.
                If Not vorBuchung Is Nothing Then
                    vorBuchung.setValue("vonZeitraum", von)
                    vorBuchung.setValue("bisZeitraum", von)
                    If vorBuchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen Then
                        vorBuchung.setValue("Buchungsdatum", von)
                    End If
                    vorBuchung.setValue("Buchungstext", "Rückrechnung Stornoreserve")
                    If vorBuchung.update() = False Then Exit Function
                    If srVermittlerVordatieren(provisionsabrechnung, vorBuchung, von) = False Then Exit Function
                End If

            End If

            checkStorno = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the percentage split of an agency booking from the intermediary bookings that
    ''' reference it, leaving out rows for the agency itself. Each percentage is the intermediary
    ''' amount × 100 / agency amount, and several rows for the same person are added together.
    ''' Example: agency 1000 with rows A 200, A 50, B 100 gives A 25 % and B 10 %. It returns
    ''' Nothing if loading fails or an exception occurs.
    ''' </summary>
    Public Function getAufteilungFromBuchungen(ByVal vertrag As ClassVertrag, ByVal agenturBuchung As ClassObjektRecord) As ClassVermittlerAufteilung
        Dim buchungen As ClassObjektRecordset
        Dim IDMitarbeiter As String
        Dim buchung As ClassObjektRecord
        Dim prozent As Double
        Dim provBetrag As Double
        Dim selZusatz As String
        Dim struktur As ClassVermittlerStruktur
        Dim aufteilung As ClassVermittlerAufteilung
        Dim definBuchungen As ClassObjektDefinition
        getAufteilungFromBuchungen = Nothing

        Try
            Dim IDAgentur As String = nzStr(agenturBuchung.getValue("IDAgentur"))
            Dim provisionsArt As ModulProvision.typProvisionsArt = agenturBuchung.getValue("art")
            Dim vonBuchung As Date = agenturBuchung.getValue("vonZeitraum")
            Dim stornoBetrag As Double = getAgenturBetrag(agenturBuchung)

            aufteilung = New ClassVermittlerAufteilung(vertrag, provisionsArt, vonBuchung, 0)

            ' A zero agency amount returns an empty split at once, which also prevents division by
            ' zero in the loop.
            If stornoBetrag = 0 Then getAufteilungFromBuchungen = aufteilung : Exit Function
            selZusatz = "IDReferenzbuchung='" & agenturBuchung.actIDInstanz & "' AND IDMitarbeiter<>'" & IDAgentur & "'"
            definBuchungen = agenturBuchung.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerBuchungenBasis, True)
            buchungen = agenturBuchung.actApplikation.loadRecords(definBuchungen, "IDMitarbeiter,Betrag", selZusatz)
            If buchungen Is Nothing Then Exit Function


            For Each buchung In buchungen
                IDMitarbeiter = nzStr(buchung.getValue("IDMitarbeiter"))
                provBetrag = buchung.getValue("betrag")
                ' Percentages are relative to the agency booking's amount, so the split can be
                ' applied to any reversal amount later.
                prozent = provBetrag * 100 / stornoBetrag
                struktur = ModulAufteilung.findAufteilung(aufteilung.actAufteilungen, IDMitarbeiter)
                If struktur Is Nothing Then
                    struktur = New ClassVermittlerStruktur(aufteilung, IDMitarbeiter, vonBuchung, Nothing, prozent, 0, Nothing)
                    ModulAufteilung.addAufteilung(aufteilung.actAufteilungen, struktur)
                Else
                    struktur.actProzent += prozent
                End If
            Next

            getAufteilungFromBuchungen = aufteilung
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns the booking's amount; for a row of the generated-bookings definition whose amount is
    ''' 0, the separate target amount is used. It returns 0 if reading the value throws.
    ''' </summary>
    Public Function getAgenturBetrag(ByVal agenturBuchung As ClassObjektRecord) As Double
        getAgenturBetrag = 0
        Try
            getAgenturBetrag = agenturBuchung.getValue("betrag")
            If agenturBuchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturSollBuchungen Then
                If getAgenturBetrag = 0 Then
                    'Infos aus "weicher Buchungstabelle" zusammentragen
                    getAgenturBetrag = agenturBuchung.getValue("sollBetrag")
                End If
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Moves the intermediaries' unsettled reserve rows that belong to an agency booking to a
    ''' single date and changes their text. Only rows on the account in the literal with no
    ''' settlement id are changed; it returns True even when none match and False on the first
    ''' update that fails.
    ''' </summary>
    Private Function srVermittlerVordatieren(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal agenturBuchung As ClassObjektRecord, ByVal datum As Date) As Boolean
        Dim definBuchungen As ClassObjektDefinition
        Dim selZusatz As String
        Dim buchungen As ClassObjektRecordset
        Dim buchung As ClassObjektRecord
        srVermittlerVordatieren = False

        Try
            selZusatz = "IDReferenzbuchung='" & agenturBuchung.actIDInstanz & "' AND IDKonto='1016554700' AND IDAbrechnung IS NULL"
            definBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerBuchungenBasis, True)
            buchungen = provisionsabrechnung.actApplikation.loadRecords(definBuchungen, "Buchungsdatum,Buchungstext", selZusatz)
            If buchungen Is Nothing Then Exit Function

            For Each buchung In buchungen
                buchung.setValue("vonZeitraum", datum)
                buchung.setValue("bisZeitraum", datum)
                ' Only realised rows carry a booking date that must follow the new period.
                If buchung.actDefinition.actIDObjekt = ModulProvision.IDObjektVermittlerIstBuchungen Then
                    buchung.setValue("Buchungsdatum", datum)
                End If
                buchung.setValue("Buchungstext", "Rückrechnung Stornoreserve")
                If buchung.update() = False Then Exit Function
            Next


            srVermittlerVordatieren = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the default intermediary split for a contract, type and period. It returns typOk with
    ''' aufteilung Nothing when the run is limited. Otherwise it runs getAgenturFormelAndBetragEx
    ''' and builds the split for every result except typError; without a formula, agenturProv keeps
    ''' the caller's value and the participation mode stays übergeordnet.
    ''' </summary>
    Public Function getStandardAufteilung(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal art As ModulProvision.typProvisionsArt, ByVal vertrag As ClassVertrag, ByVal IDVUAbrechnung As String, ByVal von As Date, ByVal bis As Date?, ByRef aufteilung As ClassVermittlerAufteilung, ByRef problem As String, Optional ByVal agenturProv As Double = 0, Optional ByRef hauptBerechnung As ClassHauptberechnung = Nothing) As ModulProvision.typAgenturProvErg
        Dim agenturFormel As ClassAgenturFormel = Nothing
        Dim srMonate As Integer = 0
        Dim beteiligung As ModulProvision.typeBeteiligungsAbrechnung = ModulProvision.typeBeteiligungsAbrechnung.übergeordnet

        getStandardAufteilung = ModulProvision.typAgenturProvErg.typError


        Try
            aufteilung = Nothing

            If provisionsabrechnung.actIsLimited Then getStandardAufteilung = ModulProvision.typAgenturProvErg.typOk : Exit Function

            ' IDVUAbrechnung is a by-value parameter, so the settlement id set by the lookup
            ' changes only the local copy, which is then used for the split.
            Select Case getAgenturFormelAndBetragEx(provisionsabrechnung, art, vertrag, von, bis, agenturFormel, IDVUAbrechnung, hauptBerechnung, agenturProv, beteiligung, srMonate, problem)
                Case ModulProvision.typAgenturProvErg.typError
                    Exit Function
                Case Else
                    'Agentur-Provision und Beteiligung standardmäßig aus der Formel ermitteln, da ohne entsprechende Formel vor der Buchung auch kein Vermittler aufgeteilt werden soll
                    'Beteiligung entspricht dem Default aus der Zuordnung

                    aufteilung = ModulAufteilung.getAufteilung(provisionsabrechnung, vertrag, art, IDVUAbrechnung, agenturProv, beteiligung, von, agenturFormel IsNot Nothing AndAlso agenturFormel.actVermittlerMehrAls100ProzentErlaubt, problem, srMonate, agenturFormel Is Nothing)
                    If aufteilung Is Nothing Then
                        If problem = "" Then problem = "Problem bei der Bestimmung der Vermittler-Aufteilung"
                        getStandardAufteilung = ModulProvision.typAgenturProvErg.typProblem
                        Exit Function
                    End If


            End Select


            getStandardAufteilung = ModulProvision.typAgenturProvErg.typOk
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

#Region "Filter und Hinweise"


    ''' <summary>
    ''' Checks the contract, resolves its agency, and builds the formula filter for vonZeitraum.
    ''' formelFilter is cleared first, so it is empty whenever typProblem or typError is returned.
    ''' </summary>
    Private Function getAgenturFormelFilter(ByVal provisionsabrechnung As ClassProvisionsabrechnung, ByVal vertrag As ClassVertrag, ByVal vonZeitraum As Date?, ByRef formelFilter As String, ByRef problem As String) As ModulProvision.typAgenturProvErg
        Dim IDagentur As String

        getAgenturFormelFilter = ModulProvision.typAgenturProvErg.typError
        Try
            formelFilter = ""
            If vertrag.checkVertrag(problem) = False Then getAgenturFormelFilter = ModulProvision.typAgenturProvErg.typProblem : Exit Function


            'OK Vertrag prüfen
            IDagentur = ModulProvision.getWieMAAgentur(provisionsabrechnung.actApplikation, vertrag.actIDAgentur, True)
            If IDagentur = "" Then
                problem = "Keine Agentur in Zuordnung angegeben" : getAgenturFormelFilter = ModulProvision.typAgenturProvErg.typProblem : Exit Function
            Else
                'Formel-Suchstring aufbauen...
                formelFilter = ModulProvision.getFormelFilter(vonZeitraum, vertrag, IDagentur, "", False)
            End If


            getAgenturFormelFilter = ModulProvision.typAgenturProvErg.typOk

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Turns the reserve-period setting into months. An empty text gives 0; "n%" gives Fix(laufzeit
    ''' × n / 100), for example 60 months and "25%" give 15, and 50 months and "25%" give 12 (12.5
    ''' truncated); a plain whole number is taken as is. Anything else returns False with a problem
    ''' text.
    ''' </summary>
    Public Function getSRMonate(ByVal srMonateStr As String, ByVal laufzeit As Integer, ByRef srMonate As Integer, ByRef problem As String) As Boolean
        getSRMonate = False

        Try
            If srMonateStr = "" Then
                srMonate = 0
            Else
                ' The percent sign is removed before the whole-number check, so "25%" is checked
                ' as "25".
                If Right(srMonateStr, 1) = "%" Then
                    srMonateStr = Left(srMonateStr, Len(srMonateStr) - 1)
                    If istGanzeZahl(srMonateStr, True) = False Then problem = "Ungültige Stornohaftungszeit" : Exit Function
                    srMonate = Fix(laufzeit * srMonateStr / 100)
                Else
                    If istGanzeZahl(srMonateStr, True) = False Then problem = "Ungültige Stornohaftungszeit" : Exit Function
                    srMonate = srMonateStr
                End If
            End If

            getSRMonate = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns the end of the payment period that contains provBeginn. The first loop steps back
    ''' from the due month in provBeginn's year to the earliest period boundary still in that year;
    ''' the second steps forward until the due day lies strictly after provBeginn. Example:
    ''' quarterly, due month 4, day 1, start 2024-02-15 gives boundaries 2024-01-01 and 2024-04-01,
    ''' so 2024-04-01 is returned.
    ''' </summary>
    Public Function getEndeZW(ByVal vertrag As ClassVertrag, ByVal provBeginn As Date, ByVal zw As ModulProvision.typZahlungsweise, ByVal hauptfälligkeit As String) As Date?
        Dim zwMonate As Integer
        Dim fälligMonat As Integer
        Dim fälligTag As Integer
        Dim fälligDate As Date
        Dim fälligDateyyyy As Date
        Dim fälligDateBefore As Date
        Dim monatstage As Integer
        getEndeZW = Nothing

        Try
            ' For a payment mode at or below wieVertragBP there is no period end, and Nothing is
            ' returned. Callers turn this into a "Bis-Zeitraum" problem.
            If zw <= ModulProvision.typZahlungsweise.wieVertragBP Then Exit Function

            zwMonate = ModulProvision.getZWMonate(zw)
            fälligMonat = ModulProvision.getFälligMonat(hauptfälligkeit)
            fälligTag = ModulProvision.getFälligTag(hauptfälligkeit)

            ' The search starts on the first of the due month so that month arithmetic is not
            ' affected by month lengths; the due day is added afterwards.
            fälligDate = New Date(provBeginn.Year, fälligMonat, 1)

            Do
                fälligDateBefore = fälligDate.AddMonths(0 - zwMonate)
                If fälligDateBefore.Year = provBeginn.Year Then
                    'in dieser Jahresrunde noch mindestens eine volle ZahlungsweisenRunde
                    fälligDate = fälligDateBefore
                Else
                    'in dieser Jahresrunde erste volle ZahlungsweisenRunde
                    Exit Do
                End If
            Loop

            Do
                'Ende erste Zahlungsweise im Jahr
                monatstage = DateTime.DaysInMonth(fälligDate.Year, fälligDate.Month)
                ' A due day beyond the month's length becomes the first of the next month; for
                ' example day 31 in April gives May 1.
                If fälligTag > monatstage Then
                    fälligDateyyyy = fälligDate.AddMonths(1)
                Else
                    fälligDateyyyy = fälligDate.AddDays(fälligTag - 1)
                End If
                ' The strict comparison means the result is always later than provBeginn, so the
                ' period loop in insertBPSollBuchungen always advances.
                If fälligDateyyyy > provBeginn Then
                    Exit Do
                End If
                fälligDate = fälligDate.AddMonths(zwMonate)
            Loop

            getEndeZW = fälligDateyyyy

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Scales an annual amount to a period. The same day of month uses whole months / 12, for
    ''' example 2024-01-15 to 2024-04-15 gives 3/12. Otherwise actual days / 365 are used, for
    ''' example 2024-01-15 to 2024-04-10 gives 86/365.
    ''' </summary>
    Public Sub getProvisionZeitraum(ByVal berechnung As ClassBerechnung, ByVal von As Date, ByVal bis As Date)
        Dim dateDiff As TimeSpan
        Try
            Dim reduzierungsText As String
            reduzierungsText = "Jahres-Provision an Zeitraum anpassen"
            If von.Day = bis.Day Then
                Dim monate As Integer = ModulProvision.getDateMonthDiff(von, bis)
                berechnung.mulDiv(monate, 12, reduzierungsText)
            Else
                dateDiff = bis - von
                berechnung.mulDiv(dateDiff.Days, 365, reduzierungsText)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a note as an agency booking of the given note type, with the text in the info field,
    ''' the contract's insurer id, status leer and no split. It returns True when the insert
    ''' returned a record. Dates given as Nothing become the default Date value.
    ''' </summary>
    Public Function insertHinweis(
            ByVal provisionsabrechnung As ClassProvisionsabrechnung,
            ByVal vertrag As ClassVertrag,
            ByVal Hinweis As String,
            ByVal von As Date?,
            ByVal bis As Date?,
            ByVal hinweisArt As ModulProvision.typProvisionsArt,
            Optional ByVal IDFormel As String = "",
            Optional ByVal vorgang As String = "",
            Optional ByVal betrag As Double = 0,
            Optional ByVal abwProtokollInfo As String = ""
            ) As Boolean
        Dim vonHinweis As Date = Nothing
        Dim bisHinweis As Date = Nothing
        insertHinweis = False

        Try
            If von Is Nothing = False Then vonHinweis = von
            If bis Is Nothing = False Then bisHinweis = bis

            insertHinweis = Not ModulBuchungen.insertAgenturBuchung(
                provisionsabrechnung,
                vertrag,
                vertrag.actIDVU,
                vonHinweis,
                bisHinweis,
                hinweisArt,
                betrag,
                Nothing,
                Hinweis,
                "",
                True,
                IDFormel,
                "",
                ModulProvision.typReferenzStatus.leer,
                0,
                Nothing,
                vorgang,
                , , ,
                , , abwProtokollInfo,
                ) Is Nothing
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Deletes rows from the generated-bookings definition only, using the given condition, limited
    ''' to the contract when one is given. With vertrag Nothing the condition applies to all
    ''' contracts. It returns the result of deleteRecordsx, or False when the definition is missing.
    ''' </summary>
    Public Function deleteAgenturSollBuchungen(ByVal applikation As ClassApplikation, ByVal vertrag As ClassVertrag, ByVal selZusatz As String) As Boolean
        Dim selZusatzComp As String
        Dim definBuchungen As ClassObjektDefinition
        deleteAgenturSollBuchungen = False

        Try
            If vertrag Is Nothing Then
                selZusatzComp = selZusatz
            Else
                selZusatzComp = ModulSql.appendBedingung(selZusatz, "IDVertrag='" & vertrag.actID & "'", "AND")
            End If

            definBuchungen = applikation.getObjektDefinition(ModulProvision.IDObjektAgenturSollBuchungen, True)
            If definBuchungen Is Nothing Then Exit Function

            deleteAgenturSollBuchungen = applikation.deleteRecordsx(definBuchungen, selZusatzComp)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

#End Region

End Module
