' Builds, looks up and stores the split of a contract's commission among intermediaries, and
' resolves the commission formula that applies to a single intermediary. getAufteilung either
' loads the existing manual split rows, when active ones exist for the contract and commission
' kind, or lets the split object compute them through update. getVermittlerProv searches formula
' records filtered by period, agency and settlement, then rejects formulas that yield no
' commission or are not percentage-based when that is demanded. Split rows are kept in collections
' keyed by intermediary ID, which addAufteilung and findAufteilung rely on. Each function reports
' exceptions through showError and returns its default value instead of throwing.
Option Compare Text

Imports elteTra
Imports elteTra.ModulObjTypConst

Public Module ModulAufteilung


    Function getAufteilung(provisionsabrechnung As ClassProvisionsabrechnung,
                                  vertrag As ClassVertrag, art As ModulProvision.typProvisionsArt, IDVUAbrechnung As String,
                                  agenturJProv As Double, beteiligungsAbrechnung As ModulProvision.typeBeteiligungsAbrechnung,
                                  vonZeitraum As Date,
                                  vermittlerMehrAls100ProzentErlaubt As Boolean, ByRef problem As String,
                                  Optional srMonate As Integer = 0, Optional nurProzentVonAgentur As Boolean = False,
                                  Optional erhöhungsAnteil As Double = 0) As ClassVermittlerAufteilung

        ' The result stays Nothing when loading or updating fails or an exception is caught, and
        ' problem may then hold the message set by update.
        getAufteilung = Nothing

        Try

            ' Cleared first, so the caller sees only a message produced by this call.
            problem = ""
            Dim aufteilung As ClassVermittlerAufteilung = New ClassVermittlerAufteilung(vertrag, art, vonZeitraum, srMonate)

            ' On the manual path, agenturJProv, beteiligungsAbrechnung, IDVUAbrechnung and the
            ' other computation flags have no effect, because only the constructor's contract,
            ' kind, period and srMonate are used.
            If hatManuelleAufteilungen(provisionsabrechnung.actApplikation, vertrag.actID, art) Then '!!! bei manuellen Aufteilungen macht es keinen Sinn, jeweils einen Vrechnungsschritt zu durchsuchen
                If aufteilung.loadAufteilungen = False Then Exit Function
            Else
                If aufteilung.update(problem, provisionsabrechnung.actIgnoreVermittlerOhneDef, beteiligungsAbrechnung, agenturJProv, IDVUAbrechnung, nurProzentVonAgentur, vermittlerMehrAls100ProzentErlaubt, erhöhungsAnteil) = False Then Exit Function
            End If

            Return aufteilung

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Function hatManuelleAufteilungen(applikation As ClassApplikation, IDVertrag As String, art As ModulProvision.typProvisionsArt) As Boolean
        hatManuelleAufteilungen = False
        Try
            ' Without a definition for split records the result stays False, so getAufteilung
            ' falls back to the computed split.
            Dim objDef As ClassObjektDefinition = applikation.getObjektDefinition(ModulProvision.IDObjektVermittlerAufteilung, True)
            If objDef Is Nothing Then Exit Function

            ' Single quotes are doubled, so an ID written as a'b becomes 'a''b' inside the filter.
            ' This is the same filter as getAufteilungSelektion, but without the validity period.
            Dim selektion As String = "IDVertrag='" & Replace(IDVertrag, "'", "''") & "' AND art=" & art
            Return applikation.datenVorhanden(objDef, selektion, deleteAuswahl.nurAktive)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function saveAufteilungen(aufteilungen As Collection) As Boolean
        saveAufteilungen = False
        Try
            ' Rows are saved in collection order and the loop stops at the first failed save. This
            ' code does not undo rows that were saved before the failure.
            For Each zeile As ClassVermittlerStruktur In aufteilungen
                If zeile.save = False Then Exit Function
            Next

            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function findAufteilung(aufteilungen As Collection, IDVermittler As String) As ClassVermittlerStruktur
        findAufteilung = Nothing
        Try
            ' Checking the key first makes a missing intermediary return Nothing instead of
            ' raising the error that indexing an absent key would raise.
            If aufteilungen.Contains(IDVermittler) = False Then Exit Function
            Return aufteilungen(IDVermittler)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function addAufteilung(aufteilungen As Collection, vermittler As ClassVermittlerStruktur) As Boolean
        addAufteilung = False
        Try

            ' For a duplicate ID the entry already stored is kept and the new object is dropped,
            ' yet True is still returned.
            If aufteilungen.Contains(vermittler.actIDVermittler) Then Return True

            aufteilungen.Add(vermittler, vermittler.actIDVermittler)
            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function getVermittlerProv(vonZeitraum As Date, art As ModulProvision.typProvisionsArt, vertrag As ClassVertrag, IDVermittler As String,
                                     ByRef problem As String, mehrereFormelnErlaubt As Boolean, ByRef keineProvision As Boolean,
                                     istBeteiligung As Boolean, IDVUAbrechnung As String, nurProzentVonVater As Boolean, ignoreVermittlerOhneDef As Boolean) As ClassVermittlerFormel

        ' Filled by reference through findFormel and then wrapped in ClassVermittlerFormel.
        Dim objRec As ClassObjektRecord = Nothing

        getVermittlerProv = Nothing
        Try

            ' Reset so a value left over from an earlier call cannot make the caller skip this
            ' intermediary.
            keineProvision = False
            Dim applikation As ClassApplikation = vertrag.actRecord.actApplikation
            Dim wieMAAgentur As String = ModulProvision.getWieMAAgentur(applikation, IDVermittler, True)
            Dim formelfilter As String = ModulProvision.getFormelFilter(vonZeitraum, vertrag, wieMAAgentur, vertrag.actIDAgentur, True, IDVUAbrechnung)

            ' The search uses the kind unbekannt, so a formula is found whatever its kind. The
            ' requested kind is checked afterwards against the AP or BP part of the formula.
            Dim suche As ModulProvision.typFormelSuche = ModulProvision.findFormel(applikation, True, istBeteiligung, ModulProvision.typProvisionsArt.unbekannt, vertrag,
                                                    formelfilter, objRec, mehrereFormelnErlaubt, IDVUAbrechnung)

            Select Case suche

                Case ModulProvision.typFormelSuche.Fehler
                    Exit Function

                Case ModulProvision.typFormelSuche.UngültigesTariffeld, ModulProvision.typFormelSuche.KeinePassendeFormel, ModulProvision.typFormelSuche.KeineFormelnHinterlegt
                    ' Only KeineFormelnHinterlegt is silenced by ignoreVermittlerOhneDef. An
                    ' invalid tariff field or a missing matching formula still fills problem, and
                    ' every one of these cases returns Nothing.
                    If ignoreVermittlerOhneDef And (suche = ModulProvision.typFormelSuche.KeineFormelnHinterlegt) Then
                        keineProvision = True ' bei ignoreVermittlerOhneDef wird keine Fehlermeldung ausgegeben
                    Else
                        problem = ModulProvision.getFormelError(suche, False)
                    End If
                    Exit Function

                ' When several formulas are allowed, processing continues with whichever record
                ' findFormel placed in objRec.
                Case ModulProvision.typFormelSuche.MehrereZutreffendeFormeln
                    If mehrereFormelnErlaubt = False Then
                        problem = ModulProvision.getFormelError(suche, False)
                        Exit Function
                    End If
            End Select

            Dim vermittlerformel As ClassVermittlerFormel = New ClassVermittlerFormel(objRec)

            ' Kinds other than AP and BP skip this check, so keineProvision is never set for them
            ' here.
            Select Case art
                Case ModulProvision.typProvisionsArt.AP
                    If vermittlerformel.actFormelAP.actTyp = ModulProvision.typFormel.keine Then
                        keineProvision = True
                        Exit Function
                    End If
                Case ModulProvision.typProvisionsArt.BP
                    If vermittlerformel.actFormelBP.actTyp = ModulProvision.typFormel.keine Then
                        keineProvision = True
                        Exit Function
                    End If
            End Select

            ' If this check fails, problem has already been filled and Nothing is returned.
            If checkProzentVonVater(art, nurProzentVonVater, vermittlerformel, problem) = False Then Exit Function

            Return vermittlerformel

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function checkProzentVonVater(art As ModulProvision.typProvisionsArt, nurProzentVonVater As Boolean, vermittlerFormel As ClassVermittlerFormel, ByRef problem As String) As Boolean
        checkProzentVonVater = False
        Try

            Dim formel As ClassFormel
            ' Any kind other than AP is checked against the BP formula.
            If art = ModulProvision.typProvisionsArt.AP Then
                formel = vermittlerFormel.actFormelAP
            Else
                formel = vermittlerFormel.actFormelBP
            End If

            ' With the flag off every formula passes. With it on, only the types prozentAgentur
            ' and prozentVermittler pass.
            If (nurProzentVonVater And (Not formel.actTyp = ModulProvision.typFormel.prozentAgentur) And (Not formel.actTyp = ModulProvision.typFormel.prozentVermittler)) Then
                problem = "Erwarte für Vermittlersatz Prozent von Agentur bzw. Vermittler"
                Exit Function
            End If

            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function getVermittlerFormel(applikation As ClassApplikation, istBeteiligung As Boolean, IDFormel As String,
                                         ByRef problem As String) As ClassVermittlerFormel

        Dim objRec As ClassObjektRecord = Nothing

        getVermittlerFormel = Nothing
        Try

            ' An empty ID returns Nothing without setting problem, so callers cannot tell it apart
            ' from a failed load.
            If IDFormel = "" Then Exit Function

            Dim objDef As ClassObjektDefinition = ModulProvision.getDefVermittlerFormel(applikation, istBeteiligung)
            ' A failed load returns Nothing and leaves problem unchanged. Only a successful query
            ' that finds no active record reports that the formula no longer exists.
            If applikation.loadRecordSel(objRec, objDef, "*", "system_ID='" & Replace(IDFormel, "'", "''") & "'", "", False, deleteAuswahl.nurAktive, False, "") = False Then Exit Function

            If objRec Is Nothing Then
                problem = "Formel existiert nicht mehr"
                Exit Function
            End If

            Return New ClassVermittlerFormel(objRec)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Function getAufteilungSelektion(IDVertrag As String, art As ModulProvision.typProvisionsArt, vonZeitraum As Date) As String
        getAufteilungSelektion = ""
        Try

            ' Rows for the contract and commission kind, narrowed by appendBedingung with AND to
            ' those valid for vonZeitraum.
            getAufteilungSelektion = "IDVertrag='" & Replace(IDVertrag, "'", "''") & "' AND art=" & art
            getAufteilungSelektion = appendBedingung(getAufteilungSelektion, ModulProvision.getGültigkeitsSelektion(vonZeitraum), "AND")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
