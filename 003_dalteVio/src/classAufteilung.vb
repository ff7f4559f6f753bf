' Holds the commission-calculation settings and splits a contract's commission among
' intermediaries. ClassProvisionsabrechnung reads its options from global database and user
' options in the constructor, and saveProvEinstellungen writes them back under the same keys.
' ClassVermittlerAufteilung fills actAufteilungen with ClassVermittlerStruktur entries for one
' contract, commission kind and period start. update computes the entries by following a
' definition's parent chain, or by taking the main intermediary plus up to two participants, and
' then spreads percentages or amounts in the order that beteiligungsAbrechnung sets.
' loadAufteilungen reads stored entries instead, and each entry can persist itself through save.
' Option Compare Text makes every string comparison in this file case-insensitive.
Option Compare Text

Imports elteTra

''' <summary>
''' Other code reads and writes these settings through public fields. The constructor fills them
''' from options, and saveProvEinstellungen stores the same set back.
''' </summary>
Public Class ClassProvisionsabrechnung
    Public actApplikation As ClassApplikation
    Public actIsDemo As Boolean
    Public actIsLimited As Boolean

    Public actVonDatum As Date
    Public actBisDatum As Date

    Public actSRDirektbuchen As Boolean
    Public actSRNieAuszahlen As Boolean
    Public actSRBuchenOhneHaftungszeit As Boolean
    Public actIgnoreVermittlerOhneDef As Boolean
    Public actAlleVermittlerAnzeigen As Boolean
    Public actImmerAgenturHinweis As Boolean
    Public actArchivVerträgeBerechnen As Boolean
    Public actFilterForderungslisteAutomatischAktualisieren As Boolean
    Public actAufteilungVonFeld As String
    Public actBuchungsdatenSpeichern As Boolean
    Public actAbweichungsTyp As ModulProvision.abweichungsTyp
    Public actAbweichung As Double
    ''' <summary>
    ''' These two comparison flags are neither loaded nor saved here, so they stay True unless other
    ''' code changes them.
    ''' </summary>
    Public actVertragsAbgleichOhneBuchstaben As Boolean = True
    Public actVertragsAbgleichOhneFührendeNullen As Boolean = True

    ''' <summary>
    ''' If reading an option throws, the error is shown and swallowed. Fields read before the
    ''' failure are set, and the later ones keep their type defaults, except the two flags
    ''' initialised to True.
    ''' </summary>
    Public Sub New(ByVal applikation As ClassApplikation, ByVal isDemo As Boolean, ByVal isLimited As Boolean)
        Dim module_id As String
        Dim frischerBeginn As Date

        module_id = "Provision"
        Try
            Me.actApplikation = applikation
            Me.actIsDemo = isDemo
            Me.actIsLimited = isLimited

            ' Each option is read by module, key, field type and default value. The returned
            ' object is converted with CBool, nzStr, nzDbl, CType or CDate to fit the field.
            Me.actSRDirektbuchen = CBool(Me.actApplikation.getGlobalDbOption(module_id, "book_sr_immediately", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            Me.actSRNieAuszahlen = CBool(Me.actApplikation.getGlobalDbOption(module_id, "discount_sr", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            Me.actSRBuchenOhneHaftungszeit = CBool(Me.actApplikation.getGlobalDbOption(module_id, "srBuchenOhneHaftungszeit", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            Me.actIgnoreVermittlerOhneDef = CBool(Me.actApplikation.getGlobalDbOption(module_id, "ignoreEmployeeWithoutDef", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            Me.actAlleVermittlerAnzeigen = CBool(Me.actApplikation.getGlobalDbOption(module_id, "alleVermittlerAnzeigen", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            Me.actImmerAgenturHinweis = CBool(Me.actApplikation.getGlobalDbOption(module_id, "immerAgenturHinweis", ModulDatentypen.dbFeldTyp.typJaNein, False, False))

            Me.actArchivVerträgeBerechnen = CBool(Me.actApplikation.getGlobalDbOption(module_id, "archivVerträgeBerechnen", ModulDatentypen.dbFeldTyp.typJaNein, False, False))
            ' The default for the auto-refresh filter depends on the data folder: True when it is
            ' not remote, False when it is.
            Me.actFilterForderungslisteAutomatischAktualisieren = CBool(Me.actApplikation.getGlobalDbOption(module_id, "filterForderungenAutoAktualisieren", ModulDatentypen.dbFeldTyp.typJaNein, Not Me.actApplikation.actDatenordnerPfad.isRemote, False))
            Me.actAufteilungVonFeld = ModulDatentypenSystem.nzStr(Me.actApplikation.getGlobalDbOption(module_id, "aufteilungVonFeld", ModulDatentypen.dbFeldTyp.typText, "", False))
            Me.actBuchungsdatenSpeichern = CBool(Me.actApplikation.getGlobalDbOption(module_id, "buchungsdatenSpeichern", ModulDatentypen.dbFeldTyp.typJaNein, True, False))

            ' The integer option is cast to the abweichungsTyp enum. saveProvEinstellungen writes
            ' it back with CInt, so the round trip keeps the enum's numeric value.
            Me.actAbweichungsTyp = CType(Me.actApplikation.getGlobalDbOption(module_id, "typImportAbweichung", ModulDatentypen.dbFeldTyp.typGanzeZahl, 0, False), ModulProvision.abweichungsTyp)
            Me.actAbweichung = ModulDatentypenSystem.nzDbl(Me.actApplikation.getGlobalDbOption(module_id, "importAbweichung", ModulDatentypen.dbFeldTyp.typDezimalzahl, 0, False))

            ' The default period runs from the first of the current month to the first of the next
            ' month. The end is therefore the first day after the month, not its last day.
            frischerBeginn = New Date(Today.Year, Today.Month, 1)
            ' The period bounds are user options, not global database options, so each user keeps
            ' their own range. They are written back with setGlobalUserOption.
            Me.actVonDatum = CDate(Me.actApplikation.getGlobalUserOption(module_id, "open_from_maturity", ModulDatentypen.dbFeldTyp.typDatum, frischerBeginn, False))
            Me.actBisDatum = CDate(Me.actApplikation.getGlobalUserOption(module_id, "open_to_maturity", ModulDatentypen.dbFeldTyp.typDatum, frischerBeginn.AddMonths(1), False))

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each field is written under the key the constructor reads. The result is True only when
    ''' every write completes. An exception stops at the failing write, leaving the earlier writes
    ''' in place, and returns False.
    ''' </summary>
    Public Function saveProvEinstellungen() As Boolean
        Dim module_id As String

        saveProvEinstellungen = False
        module_id = "Provision"
        Try
            Me.actApplikation.setGlobalDbOption(module_id, "book_sr_immediately", ModulDatentypen.dbFeldTyp.typJaNein, Me.actSRDirektbuchen)
            Me.actApplikation.setGlobalDbOption(module_id, "discount_sr", ModulDatentypen.dbFeldTyp.typJaNein, Me.actSRNieAuszahlen)
            Me.actApplikation.setGlobalDbOption(module_id, "srBuchenOhneHaftungszeit", ModulDatentypen.dbFeldTyp.typJaNein, Me.actSRBuchenOhneHaftungszeit)
            Me.actApplikation.setGlobalDbOption(module_id, "ignoreEmployeeWithoutDef", ModulDatentypen.dbFeldTyp.typJaNein, Me.actIgnoreVermittlerOhneDef)
            Me.actApplikation.setGlobalDbOption(module_id, "alleVermittlerAnzeigen", ModulDatentypen.dbFeldTyp.typJaNein, Me.actAlleVermittlerAnzeigen)
            Me.actApplikation.setGlobalDbOption(module_id, "immerAgenturHinweis", ModulDatentypen.dbFeldTyp.typJaNein, Me.actImmerAgenturHinweis)

            Me.actApplikation.setGlobalDbOption(module_id, "archivVerträgeBerechnen", ModulDatentypen.dbFeldTyp.typJaNein, Me.actArchivVerträgeBerechnen)
            Me.actApplikation.setGlobalDbOption(module_id, "filterForderungenAutoAktualisieren", ModulDatentypen.dbFeldTyp.typJaNein, Me.actFilterForderungslisteAutomatischAktualisieren)
            Me.actApplikation.setGlobalDbOption(module_id, "aufteilungVonFeld", ModulDatentypen.dbFeldTyp.typText, Me.actAufteilungVonFeld)
            Me.actApplikation.setGlobalDbOption(module_id, "buchungsdatenSpeichern", ModulDatentypen.dbFeldTyp.typJaNein, Me.actBuchungsdatenSpeichern)

            ' The enum is stored as its integer value to match the typGanzeZahl read in the
            ' constructor.
            Me.actApplikation.setGlobalDbOption(module_id, "typImportAbweichung", ModulDatentypen.dbFeldTyp.typGanzeZahl, CInt(Me.actAbweichungsTyp))
            Me.actApplikation.setGlobalDbOption(module_id, "importAbweichung", ModulDatentypen.dbFeldTyp.typDezimalzahl, Me.actAbweichung)

            Me.actApplikation.setGlobalUserOption(module_id, "open_from_maturity", ModulDatentypen.dbFeldTyp.typDatum, Me.actVonDatum)
            Me.actApplikation.setGlobalUserOption(module_id, "open_to_maturity", ModulDatentypen.dbFeldTyp.typDatum, Me.actBisDatum)
            saveProvEinstellungen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Works as a gate. It returns True for a non-demo instance; in demo mode it shows the demo
    ''' message and returns False.
    ''' </summary>
    Public Function checkDemo() As Boolean
        checkDemo = False

        Try
            If Me.actIsDemo Then
                Call showMeldungInDemoNichtFreigeschaltet()
                Exit Function
            Else
                checkDemo = True
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Shared, so callers can show the demo message without an instance.
    ''' </summary>
    Public Shared Sub showMeldungInDemoNichtFreigeschaltet()
        Try
            ModulMeldung.aBMsgBox("Diese Funktion ist in der Demo-Version nicht freigeschaltet!", "", "", "", False, System.Windows.MessageBoxImage.None, False)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

End Class

''' <summary>
''' One intermediary's entry in a split. The computed constructor leaves actZeile Nothing and
''' carries a ClassBerechnung. The record constructor reads stored columns and leaves actBerechnung
''' Nothing. save creates a record on first use.
''' </summary>
Public Class ClassVermittlerStruktur
    Public actVermittlerAufteilung As ClassVermittlerAufteilung
    Public actZeile As ClassObjektRecord

    Public actID As String
    Public actIDVermittler As String
    Public actFormel As ClassVermittlerFormel
    Public actProzent As Double
    Public actBetrag As Double ' evtl kein Betrag, sondern Formel!!
    Public actInfoX As String
    Public actBerechnung As ClassBerechnung
    Public actStornoreserve As Double

    Public actVon As Date
    ''' <summary>
    ''' Nullable, so an entry can have an open end. Entries built by addVermittler always pass
    ''' Nothing here.
    ''' </summary>
    Public actBis As Date?
    Public actLastChangeAt As Date

    ''' <summary>
    ''' Used by addVermittler. actID, actFormel, actInfoX and actStornoreserve stay empty here;
    ''' addVermittler sets actStornoreserve and actFormel right after construction.
    ''' </summary>
    Public Sub New(ByVal vermittlerAufteilung As ClassVermittlerAufteilung, ByVal IDVermittler As String, ByVal von As Date, ByVal bis As Date?, ByVal prozent As Double, ByVal betrag As Double, ByVal berechnung As ClassBerechnung)
        Try
            Me.actVermittlerAufteilung = vermittlerAufteilung
            Me.actZeile = Nothing
            Me.actVon = von
            Me.actBis = bis
            Me.actBerechnung = berechnung
            Me.actIDVermittler = IDVermittler
            Me.actProzent = prozent
            Me.actBetrag = betrag

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' If a conversion such as CDate fails, the error is shown and the remaining fields keep their
    ''' defaults. The object is still created, and loadAufteilungen adds it anyway.
    ''' </summary>
    Public Sub New(ByVal vermittlerAufteilung As ClassVermittlerAufteilung, ByVal zeile As ClassObjektRecord)
        Try
            Me.actVermittlerAufteilung = vermittlerAufteilung
            Me.actZeile = zeile
            Me.actID = ModulDatentypenSystem.nzStr(zeile.getValue("system_ID"))
            Me.actIDVermittler = ModulDatentypenSystem.nzStr(zeile.getValue("IDVermittler"))
            Me.actFormel = ModulAufteilung.getVermittlerFormel(zeile.actApplikation, False, ModulDatentypenSystem.nzStr(zeile.getValue("IDFormel")), "")
            Me.actStornoreserve = ModulDatentypenSystem.nzDbl(zeile.getValue("Stornosatz"))
            Me.actVon = CDate(zeile.getValue("gültigVon"))
            Me.actBis = zeile.getValue("gültigBis")
            Me.actInfoX = ModulDatentypenSystem.nzStr(zeile.getValue("Info"))
            Me.actProzent = ModulDatentypenSystem.nzDbl(zeile.getValue("Prozent"))
            ' Stored rows keep only Prozent, so a loaded entry has amount 0 and no calculation to
            ' recompute from.
            Me.actBetrag = 0
            Me.actLastChangeAt = CDate(zeile.getValue("system_last_change_at"))
            Me.actBerechnung = Nothing

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new record of the split object definition when none exists yet, then writes all
    ''' columns and calls update on the record. The result is update's result, or False if record
    ''' creation fails or throws.
    ''' </summary>
    Public Function save() As Boolean
        Dim definition As ClassObjektDefinition
        Dim IDFormel As String

        save = False
        Try
            If Me.actZeile Is Nothing Then
                definition = Me.actVermittlerAufteilung.actVertrag.actRecord.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerAufteilung, True)
                Me.actZeile = ModulObjektRecordset.newObjektRecord(Me.actVermittlerAufteilung.actVertrag.actRecord.actApplikation, definition, "", ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, True)
                If Me.actZeile Is Nothing Then Exit Function
                ' The owner group is copied from the contract only when the record is created, so
                ' saving again never changes the owner of an existing row.
                Call Me.actZeile.setValue("system_IDUserGroupOwner", Me.actVermittlerAufteilung.actVertrag.actIDOwner, True)
            End If

            Call Me.actZeile.setValue("Art", Me.actVermittlerAufteilung.actArt, True)
            Call Me.actZeile.setValue("IDVertrag", Me.actVermittlerAufteilung.actVertrag.actID, True)
            Call Me.actZeile.setValue("IDVermittler", actIDVermittler, True)
            Call Me.actZeile.setValue("gültigVon", Me.actVon, True)
            Call Me.actZeile.setValue("gültigBis", Me.actBis, True)
            ' An entry without a formula is stored with an empty IDFormel. The record constructor
            ' passes that value back to getVermittlerFormel when the entry is loaded.
            If Me.actFormel Is Nothing Then
                IDFormel = ""
            Else
                IDFormel = Me.actFormel.actID
            End If
            Call Me.actZeile.setValue("IDFormel", IDFormel, True)
            Call Me.actZeile.setValue("Prozent", Me.actProzent, True)
            Call Me.actZeile.setValue("Info", Me.actInfoX, True)
            ' Written to the same Stornosatz column that the record constructor reads into
            ' actStornoreserve.
            Call Me.actZeile.setValue("Stornosatz", Me.actStornoreserve, True)

            save = Me.actZeile.update("", True, False, False, False)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Looks up the short info for actIDVermittler in the intermediary object definition. update
    ''' uses it as the main intermediary's label for participants. The result is an empty string if
    ''' the lookup throws.
    ''' </summary>
    Public Function getVermittlerName(ByVal applikation As ClassApplikation) As String
        Dim definition As ClassObjektDefinition

        getVermittlerName = ""
        Try
            definition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True)
            getVermittlerName = definition.getKurzinfo(actIDVermittler)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
End Class

''' <summary>
''' The split of one contract's commission of one kind, starting at actVonZeitraum. actAufteilungen
''' is a 1-based Collection of ClassVermittlerStruktur. update replaces its contents;
''' loadAufteilungen appends stored rows and marks the split as manual.
''' </summary>
Public Class ClassVermittlerAufteilung
    Public actVertrag As ClassVertrag
    Public actArt As ModulProvision.typProvisionsArt
    Public actVonZeitraum As Date

    Public actStornoHaftungszeit As Integer

    Public actAufteilungen As New Collection
    Public actIstManuelleAufteilung As Boolean = False

    Public Sub New(ByVal vertrag As ClassVertrag, ByVal art As ModulProvision.typProvisionsArt, vonZeitraum As Date, Optional ByVal stornoHaftungszeit As Integer = 0)
        Try
            Me.actVertrag = vertrag
            Me.actArt = art
            Me.actVonZeitraum = vonZeitraum
            Me.actStornoHaftungszeit = stornoHaftungszeit

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False with a message in problem on failure. It returns True with an empty collection
    ''' when the contract has no record or no main intermediary, and also when the main lookup
    ''' returns Nothing but reports securedProvisionsbasis.
    ''' </summary>
    Public Function update(ByRef problem As String, ignoreVermittlerOhneDef As Boolean, beteiligungsAbrechnung As ModulProvision.typeBeteiligungsAbrechnung, agenturJProv As Double, IDVUAbrechnung As String, nurProzentVonVater As Boolean, mehrAls100ProzentErlaubt As Boolean, Optional ByVal erhöhungsAnteil As Double = 0) As Boolean
        Dim securedProvisionsbasis As Boolean
        Dim vermittlerFormel As ClassVermittlerFormel
        Dim hauptVermittler As ClassVermittlerStruktur
        Dim beteiligterVermittlerName As String

        Dim IDVater As String
        Dim IDVermittler As String

        Dim startIndex As Integer
        Dim endIndex As Integer
        Dim diffIndex As Integer
        Dim index As Integer
        Dim vermittler As ClassVermittlerStruktur
        Dim prozentVonVermittlerX As Double

        update = False
        Try
            ' A fresh collection on each call, so repeated calls never accumulate old entries.
            Me.actAufteilungen = New Collection

            If Me.actVertrag.actRecord Is Nothing Then
                update = True
                Exit Function
            End If

            If Me.actVertrag.actIDVermittler <> "" Then
                ' The lookup's securedProvisionsbasis output decides the result when no formula
                ' comes back. If it is set, update returns True with no entries; if not, it
                ' returns False with whatever message the lookup left in problem.
                vermittlerFormel = ModulAufteilung.getVermittlerProv(Me.actVonZeitraum, Me.actArt, Me.actVertrag, Me.actVertrag.actIDVermittler, problem, True, securedProvisionsbasis, False, IDVUAbrechnung, nurProzentVonVater, ignoreVermittlerOhneDef)

                If vermittlerFormel Is Nothing Then
                    If securedProvisionsbasis Then
                        update = True
                    End If
                    Exit Function
                End If
                'Rekursiv aufbauen ...
                If Me.actVertrag.actBeteiligung1 = "" Then
                    IDVermittler = Me.actVertrag.actIDVermittler
                    Do
                        ' Every chain member gets the same agency provision, a main-intermediary
                        ' percent of 0 and actVonZeitraum as the current due date. A
                        ' prozentVermittler formula in the chain therefore starts from 0.
                        hauptVermittler = addVermittler(IDVermittler, agenturJProv, vermittlerFormel, beteiligungsAbrechnung, problem, 0, "", Me.actVonZeitraum, erhöhungsAnteil)
                        If hauptVermittler Is Nothing Then
                            GoTo ende
                        End If
                        If Me.actArt = ModulProvision.typProvisionsArt.AP Then
                            IDVater = vermittlerFormel.actIDVaterAP
                        Else
                            IDVater = vermittlerFormel.actIDVaterBP
                        End If
                        ' Only a definition naming itself as parent is detected here. Under Option
                        ' Compare Text, IDs that differ only in case count as equal.
                        If IDVater = vermittlerFormel.actID Then
                            problem = "Zirkelbezug für Vater-AP/Vater-BP in Vermittler-Definition '" & vermittlerFormel.actID & "'"
                            GoTo ende
                        End If
                        If IDVater = "" Then
                            Exit Do
                        Else
                            vermittlerFormel = ModulAufteilung.getVermittlerFormel(Me.actVertrag.actRecord.actApplikation, False, IDVater, problem)
                            If vermittlerFormel Is Nothing Then
                                GoTo ende
                            End If

                            ' The parent's formula must pass checkProzentVonVater for this
                            ' commission kind and the nurProzentVonVater flag; otherwise update
                            ' stops with False.
                            If Not ModulAufteilung.checkProzentVonVater(Me.actArt, nurProzentVonVater, vermittlerFormel, problem) Then
                                GoTo ende
                            End If
                            IDVermittler = vermittlerFormel.actIDMitarbeiter
                        End If
                    Loop
                Else
                    ' With participants, the parent chain is not followed. The main intermediary
                    ' is added, then Beteiligung1 and Beteiligung2; an empty ID is skipped. Each
                    ' participant receives the main intermediary's actProzent, as computed by
                    ' addVermittler before distribution, and the main's name.
                    hauptVermittler = addVermittler(Me.actVertrag.actIDVermittler, agenturJProv, vermittlerFormel, beteiligungsAbrechnung, problem, 0, "", Me.actVonZeitraum, erhöhungsAnteil)
                    If hauptVermittler Is Nothing Then
                        ' The suffix records which step failed, so the message shows main
                        ' intermediary, first or second participant.
                        problem += " (Hauptvermittler)"
                        GoTo ende
                    End If

                    beteiligterVermittlerName = hauptVermittler.getVermittlerName(Me.actVertrag.actRecord.actApplikation)
                    If Not Me.addVermittlerBeteiligung(Me.actVertrag.actBeteiligung1, problem, hauptVermittler.actProzent, beteiligterVermittlerName, agenturJProv, IDVUAbrechnung, beteiligungsAbrechnung, nurProzentVonVater, Me.actVonZeitraum, erhöhungsAnteil) Then
                        problem += " (1. Beteiligter)"
                        GoTo ende
                    End If

                    If Not Me.addVermittlerBeteiligung(Me.actVertrag.actBeteiligung2, problem, hauptVermittler.actProzent, beteiligterVermittlerName, agenturJProv, IDVUAbrechnung, beteiligungsAbrechnung, nurProzentVonVater, Me.actVonZeitraum, erhöhungsAnteil) Then
                        problem += " (2. Beteiligter)"
                        GoTo ende
                    End If
                End If
                'jetzt von oben nach unten die Beträge ausrechnen:
                If beteiligungsAbrechnung = ModulProvision.typeBeteiligungsAbrechnung.untergeordnet Then
                    startIndex = Me.actAufteilungen.Count
                    endIndex = 1
                    diffIndex = -1
                Else
                    startIndex = 1
                    endIndex = Me.actAufteilungen.Count
                    diffIndex = 1
                End If
                ' The running total of values already assigned. Each later entry has it subtracted
                ' before its value is read. For example, with 30 then 50 in loop order, the first
                ' keeps 30 and the total becomes 30, the second becomes 20, and the total ends at
                ' 50.
                prozentVonVermittlerX = 0

                For index = startIndex To endIndex Step diffIndex
                    vermittler = CType(Me.actAufteilungen.Item(index), ClassVermittlerStruktur)
                    ' For gleichwertig, entries keep the values from addVermittler untouched and
                    ' the running total stays 0.
                    If beteiligungsAbrechnung <> ModulProvision.typeBeteiligungsAbrechnung.gleichwertig Then
                        'NUR wenn Agentur-Provision angteben wurde: Dann müssen die Wert-Sätze von oben nach unter verteilt werden!:
                        If agenturJProv = 0 And vermittler.actProzent = 0 Then 'sonst muss der Vermittler 0EUR für die Agentur aufteilen ...
                            'Betrag => Betrag
                            If prozentVonVermittlerX <> 0 Then
                                Call vermittler.actBerechnung.subtract(prozentVonVermittlerX, "Untervermittler-Provision abziehen")
                            End If
                            ' Amount branch, used with no agency provision and a zero percentage:
                            ' the reduced result becomes actBetrag and is added to the running
                            ' total.
                            vermittler.actBetrag = vermittler.actBerechnung.getBetrag
                            prozentVonVermittlerX += vermittler.actBetrag
                        Else
                            'Prozent => Prozent
                            If prozentVonVermittlerX <> 0 Then
                                Call vermittler.actBerechnung.subtract(prozentVonVermittlerX, "Untervermittler-Provision abziehen")
                            End If
                            ' Percent branch: the reduced result overwrites actProzent, which is
                            ' what the 100% check below adds up.
                            vermittler.actProzent = vermittler.actBerechnung.getBetrag
                            prozentVonVermittlerX += vermittler.actProzent
                        End If
                    End If
                Next index
                ' The check applies only when an agency provision was given. The 0.01 margin
                ' absorbs rounding, and with gleichwertig the total is 0, so the check never
                ' fires.
                If agenturJProv <> 0 Then
                    If prozentVonVermittlerX > 100.01 And Not mehrAls100ProzentErlaubt Then
                        'Abfall, wenn manuell definierter Provisionssatz falsch eingegebn wurde:
                        problem = "Ungültige Vermittler-Aufteilung. Es wurden mehr als 100% verteilt."
                        GoTo ende
                    End If
                End If
            End If
            ' Also reached when the contract has no main intermediary, which leaves the collection
            ' empty.
            update = True

        Catch ex As Exception
            ' The exception message goes to problem and the result stays False.
            problem = ex.Message
            ModulMeldung.showError(ex, 0, "")
        End Try
' Every GoTo ende lands here with update still False and problem set by the failing step.
ende:
    End Function

    ''' <summary>
    ''' An empty participant ID counts as success and adds nothing. Otherwise the participant's
    ''' provision is looked up and added through addVermittler, using the main intermediary's
    ''' percentage and label.
    ''' </summary>
    Private Function addVermittlerBeteiligung(ByVal IDVermittler As String, ByRef problem As String, ByVal hauptVermittlerProzent As Double, ByVal hauptVermittlerInfo As String, ByVal agenturJProv As Double, IDVUAbrechnung As String, beteiligungsAbrechnung As ModulProvision.typeBeteiligungsAbrechnung, nurProzentVonVater As Boolean,
                                              Optional ByVal aktuelleFälligkeit As Date? = Nothing, Optional ByVal erhöhungsAnteil As Double = 0) As Boolean
        Dim securedProvisionsbasis As Boolean
        Dim vermittlerFormel As ClassVermittlerFormel
        Dim beteiligter As ClassVermittlerStruktur

        addVermittlerBeteiligung = False
        Try
            If IDVermittler = "" Then
                addVermittlerBeteiligung = True
                Exit Function
            End If

            ' The last argument is always False, so the ignoreVermittlerOhneDef flag that update
            ' passes to the main lookup never reaches participants.
            vermittlerFormel = ModulAufteilung.getVermittlerProv(Me.actVonZeitraum, Me.actArt, Me.actVertrag, IDVermittler, problem,
                                                                 False, securedProvisionsbasis, True, IDVUAbrechnung, nurProzentVonVater, False)
            If vermittlerFormel Is Nothing Then
                Exit Function
            End If
            beteiligter = addVermittler(IDVermittler, agenturJProv, vermittlerFormel, beteiligungsAbrechnung, problem, hauptVermittlerProzent, hauptVermittlerInfo, aktuelleFälligkeit, erhöhungsAnteil)
            If beteiligter Is Nothing Then
                Exit Function
            End If
            'ohaha. zum Schluss kann der Beteiligte auch Vater sein. Dann müssen mehrere Abrechnungen erstellt werden ...

            addVermittlerBeteiligung = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Picks the AP or BP formula by actArt. A formula-type text gets its placeholders filled, then
    ''' the value is turned into a percent of the agency provision or an amount, wrapped in a new
    ''' entry and added to actAufteilungen. Returns Nothing with problem set on failure.
    ''' </summary>
    Private Function addVermittler(ByVal IDVermittler As String, ByVal agenturJProv As Double, ByVal vermittlerFormel As ClassVermittlerFormel, beteiligungsAbrechnung As ModulProvision.typeBeteiligungsAbrechnung, ByRef problem As String,
                                                         Optional ByVal hauptVermittlerProzent As Double = 0, Optional ByVal hauptVermittlerInfo As String = "", Optional ByVal aktuelleFälligkeit As Date? = Nothing, Optional ByVal erhöhungsAnteil As Double = 0) As ClassVermittlerStruktur
        Dim vertrag As ClassObjektRecord
        Dim formel As ClassFormel
        Dim newFormel As String
        Dim provisionsBasis As String

        Dim newVermittler As ClassVermittlerStruktur
        Dim stornoReserve As Double

        addVermittler = Nothing
        Try
            vertrag = Me.actVertrag.actRecord

            If Me.actArt = ModulProvision.typProvisionsArt.AP Then
                formel = vermittlerFormel.actFormelAP
            Else
                formel = vermittlerFormel.actFormelBP
            End If
            If formel.actTyp = ModulProvision.typFormel.formel Then
                ' CStr uses the current culture, so a comma decimal separator is replaced by a dot
                ' before insertion. For example, 1234,5 becomes 1234.5 in the formula text.
                provisionsBasis = ModulString.textErsetzen(CStr(agenturJProv), ",", ".", CompareMethod.Text)
                newFormel = ModulString.textErsetzen(formel.actFormel, "[Provisionsbasis]", provisionsBasis, CompareMethod.Text)
                newFormel = ModulString.textErsetzen(newFormel, "[Agenturprovision]", provisionsBasis, CompareMethod.Text)
                newFormel = ModulString.textErsetzen(newFormel, "[AktuelleFälligkeit]", ModulSql.objToSqlConst(aktuelleFälligkeit, ModulDatentypen.dbFeldTyp.typDatum, False, "'"), CompareMethod.Text)

                ' Remaining placeholders are filled from the contract record. On failure the
                ' message is prefixed with the intermediary's name, and a generic text is used if
                ' none was given.
                If Not ModulProvision.provPlatzhalterErsetzen(vertrag, newFormel, problem) Then
                    If problem = "" Then
                        problem = "Problem bei der Ersetzung der Formel-Platzhalter"
                    End If
                    problem = ModulProvision.getVermittlerName(vertrag.actApplikation, vermittlerFormel.actIDMitarbeiter) & ": " & problem
                    Exit Function
                End If

                ' The substituted text is written into the ClassFormel object held by
                ' vermittlerFormel, not into a copy. Later readers of that object see the
                ' filled-in text.
                formel.actFormel = newFormel
            End If
            'jetzt steht der Wert fest (der Provisionswert oder die Formel!):
            Dim info As String = "Vermittler-Provision"
            Dim berechnung As ClassBerechnung
            Dim prozentVonAgentur As Double
            Dim betrag As Double
            ' prozentAgentur: the formula value already is the percent of the agency provision. A
            ' value of -1 means none is defined.
            If formel.actTyp = ModulProvision.typFormel.prozentAgentur Then
                If formel.actWert = -1 Then
                    problem = "Kein Formelwert für Vermittler-Provision vorhanden (" & vermittlerFormel.actID & ")"
                    Exit Function
                End If
                berechnung = New ClassBerechnung(formel.actWert, info, "% von der Agentur")
                prozentVonAgentur = formel.actWert
            ElseIf formel.actTyp = ModulProvision.typFormel.prozentVermittler Then
                If beteiligungsAbrechnung = ModulProvision.typeBeteiligungsAbrechnung.übergeordnet Then
                    problem = "Ungültige Beteiligungs-Abrechnung. Prozent vom Vermittler ist nicht in Verbindung mit übergeordneter Abrechnung erlaubt!"
                    Exit Function
                End If
                If formel.actWert = -1 Then
                    problem = "Kein Formelwert für Vermittler-Provision vorhanden (" & vermittlerFormel.actID & ")"
                    Exit Function
                End If
                berechnung = New ClassBerechnung(hauptVermittlerProzent, info, "% Hauptvermittler " & hauptVermittlerInfo)
                berechnung.calcProzente(formel.actWert, "Prozent von Hauptvermittler in Prozent von Agentur umrechnen")
                prozentVonAgentur = berechnung.getBetrag()
            Else
                ' Other types yield a yearly amount computed with the contract's default payment
                ' mode. Without agency provision it stays an amount with 0 percent. Otherwise it
                ' becomes amount times 100 divided by agency provision; for example, 150 against
                ' 600 gives 25 percent.
                berechnung = formel.calcProvBetragJahr(Me.actVertrag.actZWDefault, vertrag, problem, 0, "", " (Vermittler-Provision)", Me.actVonZeitraum)
                If berechnung Is Nothing Then
                    Exit Function
                End If
                ' A factor of 0 means no increase share was given, so it never zeroes the amount.
                If erhöhungsAnteil <> 0 Then
                    berechnung.mul(erhöhungsAnteil, "Erhöhungs-Anteil")
                End If
                If agenturJProv = 0 Then
                    prozentVonAgentur = 0
                    betrag = berechnung.getBetrag
                Else
                    berechnung.mulDiv(100, agenturJProv, "Umrechnung in Prozente von Agentur")
                    prozentVonAgentur = berechnung.getBetrag
                    betrag = 0
                End If
            End If

            ' Only AP entries carry the definition's reserve; all other kinds get 0.
            If Me.actArt = ModulProvision.typProvisionsArt.AP Then
                stornoReserve = vermittlerFormel.actStornoReserve
            Else
                stornoReserve = 0
            End If

            ' Validity starts at actVonZeitraum and stays open-ended. The formula is attached
            ' afterwards, so save can store its ID.
            newVermittler = New ClassVermittlerStruktur(Me, IDVermittler, Me.actVonZeitraum, Nothing, prozentVonAgentur, betrag, berechnung)
            newVermittler.actStornoreserve = stornoReserve
            newVermittler.actFormel = vermittlerFormel

            ' addAufteilung can refuse the entry; the new entry is then dropped and the caller
            ' gets Nothing.
            If Not ModulAufteilung.addAufteilung(Me.actAufteilungen, newVermittler) Then
                problem = "Ungültige Vermittler-Struktur"
                Exit Function
            End If

            addVermittler = newVermittler

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Loads the stored, active split rows selected for this contract, kind and period, and appends
    ''' them to actAufteilungen without clearing it. The manual flag and True are set only when
    ''' every row was added, which includes an empty result.
    ''' </summary>
    Public Function loadAufteilungen() As Boolean
        Dim definitionAufteilung As ClassObjektDefinition
        Dim liste As ClassObjektRecordset
        Dim zeile As ClassObjektRecord
        Dim selektion As String
        Dim vermittlerStructure As ClassVermittlerStruktur

        loadAufteilungen = False
        Try
            definitionAufteilung = Me.actVertrag.actRecord.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerAufteilung, True)
            If definitionAufteilung Is Nothing Then
                Exit Function
            End If

            selektion = ModulAufteilung.getAufteilungSelektion(Me.actVertrag.actID, Me.actArt, Me.actVonZeitraum)
            liste = Me.actVertrag.actRecord.actApplikation.loadRecords(definitionAufteilung, "*", selektion, "", 0, False, ModulObjTypConst.deleteAuswahl.nurAktive, Nothing, Nothing)
            If liste Is Nothing Then
                Exit Function
            End If

            For Each zeile In liste
                ' Loaded entries have no ClassBerechnung, so only their stored Prozent is
                ' available.
                vermittlerStructure = New ClassVermittlerStruktur(Me, zeile)
                If Not ModulAufteilung.addAufteilung(Me.actAufteilungen, vermittlerStructure) Then
                    Exit Function
                End If
            Next zeile
            Me.actIstManuelleAufteilung = True
            loadAufteilungen = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

End Class
