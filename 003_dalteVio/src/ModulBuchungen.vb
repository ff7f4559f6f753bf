' Creates, reconciles and saves agency bookings and the broker bookings derived from them, on top
' of the application's object-record layer. insertAgenturBuchung finds or creates the agency
' record, using the clause from getBuchungSelektion to match it. It sets the record's target
' amount (SollBetrag) and actual amount (Betrag) and hands it to saveAgenturBuchung, which
' computes Status with updateStatus, writes the record and, when a split is supplied, rebuilds the
' broker rows through updateVermittlerBuchungen and insertVermittlerBuchung. sollNachIst,
' vermittlerBuchungenToIst and istAkzeptieren move existing bookings from the Soll to the Ist
' definition by rewriting system_idObject. Each routine catches its own exceptions, reports them
' through showError and then returns False, Nothing or a partial result instead of throwing;
' Option Compare Text makes the string equality tests on IDs here case-insensitive.
Option Compare Text

Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulApplication
Imports elteTra.ModulSonstiges
Imports elteTra.ModulSql
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjektRecordset
Imports elteTra.ModulStartup.beanApplication
Imports elteTra.ModulStartup
Imports System.Windows
Public Module ModulBuchungen

    ''' <summary>
    ''' Builds the WHERE clause that insertAgenturBuchung uses to find an existing agency booking
    ''' for one kind and period. It always starts with the kind and a reference condition. It then
    ''' adds contract conditions that depend on whether the kind is one of the three hint kinds.
    ''' Example: a non-hint kind with IDVertrag "V1" and no reference yields "Art=&lt;n&gt; AND
    ''' IDReferenzbuchung is null AND &lt;IDVertrag condition&gt; AND VonZeitraum=&lt;date
    ''' constant&gt;". On an exception the clause built so far is returned.
    ''' </summary>
    Public Function getBuchungSelektion(
                    IDVertrag As String,
                    von As Date,
                    provArt As ModulProvision.typProvisionsArt,
                    IDVUAbrechnung As String,
                    Vertragsnummer As String,
                    IDReferenzbuchung As String,
                    referenzStatus As ModulProvision.typReferenzStatus) As String

        Dim buchungSelektion As String = ""

        Try

            ' The enum is concatenated as its numeric value, so the column Art is compared as a
            ' number.
            buchungSelektion = "Art=" & provArt

            ' Without a reference ID only unreferenced rows match. With one, the row must carry
            ' that reference and the given referenzStatus, so a base booking and the bookings
            ' referencing it never match each other.
            If IDReferenzbuchung = "" Then
                buchungSelektion &= " AND IDReferenzbuchung is null"

            Else
                ' Single quotes are doubled so the ID stays inside the SQL string literal.
                buchungSelektion &= " AND IDReferenzbuchung='" & Replace(IDReferenzbuchung, "'", "''") & "' AND ReferenzStatus=" & referenzStatus

            End If

            Dim selAllgemein As String

            Select Case provArt

                Case ModulProvision.typProvisionsArt.HinweisAllgemein, ModulProvision.typProvisionsArt.HinweisAP, ModulProvision.typProvisionsArt.HinweisBP

                    ' Hint bookings may exist without a contract; such rows are matched instead by
                    ' the settlement insurer ID and the contract number, through the two
                    ' getFeldSelektion conditions.
                    selAllgemein = "IDVertrag is null AND " &
                                    getFeldSelektion("IDVU", dbFeldTyp.typText, IDVUAbrechnung) & " AND " &
                                    getFeldSelektion("Vertragsnummer", dbFeldTyp.typText, Vertragsnummer)

                    If IDVertrag = "" Then
                        buchungSelektion = buchungSelektion & " AND " & selAllgemein
                    Else
                        ' With a known contract, a hint row matches either when it is bound to
                        ' that contract or when it is an unbound row that fits the insurer and the
                        ' contract number.
                        buchungSelektion = buchungSelektion & " AND (" & getFeldSelektion("IDVertrag", dbFeldTyp.typText, IDVertrag) & " OR " & selAllgemein & ")"
                    End If

                Case Else

                    ' Non-hint kinds need a contract; without one the message is shown and the
                    ' clause keeps only the kind and reference conditions.
                    If IDVertrag = "" Then
                        aBMsgBox("Erwarte Vertrags-Zuordnung")
                    Else
                        ' VonZeitraum is part of the match, so each period of a contract gets its
                        ' own agency booking.
                        buchungSelektion = buchungSelektion & " AND " &
                                           getFeldSelektion("IDVertrag", dbFeldTyp.typText, IDVertrag) &
                                           " AND VonZeitraum=" & sqlDateKonst(von)
                    End If

            End Select

        Catch ex As Exception

            showError(ex)

        End Try

        Return buchungSelektion

    End Function

    'L05
    Public Function insertAgenturBuchung(
                provisionsabrechnung As ClassProvisionsabrechnung,
                vertrag As ClassVertrag,
                IDVUAbrechnung As String,
                vonZeitraum As Date,
                bisZeitraum As Date,
                provArt As ModulProvision.typProvisionsArt,
                betrag As Double,
                buchungsdatum As Date?,
                buchungInfo As String,
                betragInfo As String,
                Optional flagDefaultSollBuchung As Boolean = False,
                Optional IDFormel As String = "",
                Optional IDReferenzBuchung As String = "",
                Optional referenzStatus As ModulProvision.typReferenzStatus = ModulProvision.typReferenzStatus.leer,
                Optional initSollBetrag As Double = 0,
                Optional aufteilung As ClassVermittlerAufteilung = Nothing,
                Optional vorgang As String = "",
                Optional IDKonto As String = "",
                Optional ByRef isNew As Boolean = False,
                Optional inklFehlermeldung As Boolean = True,
                Optional ByRef meldung As String = "",
                Optional flagImmerAbgleichen As Boolean = False,
                Optional abwProtokollInfo As String = "",
                Optional importOhneAbgleich As Boolean = False) As ClassObjektRecord

        ' Finds or creates the agency booking for one contract, kind and period, sets its amounts
        ' and saves it; it returns the saved record, or Nothing when any step fails.
        ' flagDefaultSollBuchung picks the Soll definition, otherwise the Ist definition is used.
        ' New or restored rows take betrag as SollBetrag in Soll mode; in Ist mode they take it as
        ' Betrag, with initSollBetrag as the target. Existing Soll rows updated in Ist mode keep
        ' their old SollBetrag, and existing Ist rows must already hold the same rounded Betrag.
        ' isNew and meldung are returned to the caller by reference.
        Dim buchung As ClassObjektRecord = Nothing

        Try

            Dim flagNewBuchung As Boolean
            Dim flagKopfdaten As Boolean


            flagNewBuchung = False
            ' flagKopfdaten decides whether the header fields below are rewritten. It is switched
            ' off only when an existing Ist row is updated, so that row's stored contract data
            ' stays as it was.
            flagKopfdaten = True
            insertAgenturBuchung = Nothing
            Dim applikation As ClassApplikation
            applikation = provisionsabrechnung.actApplikation

            Dim objID As String
            Dim sollBetrag As Double
            Dim istBetrag As Double
            Dim defBuchungen As ClassObjektDefinition
            Dim selBuchung As String

            'Lade Basis-Definition
            If flagDefaultSollBuchung Then
                objID = ModulProvision.IDObjektAgenturSollBuchungen 'AgenturBuchungenSYS
            Else

                ' Hint kinds carry no Ist amount, so they are refused for Ist bookings. The
                ' message goes to meldung, and also to a message box if inklFehlermeldung is set,
                ' and the function returns Nothing.
                If (provArt = ModulProvision.typProvisionsArt.HinweisAllgemein Or
                    provArt = ModulProvision.typProvisionsArt.HinweisAP Or
                    provArt = ModulProvision.typProvisionsArt.HinweisBP) Then
                    meldung = "Ungültige Provisionsart für Ist-Buchung"
                    If inklFehlermeldung Then
                        aBMsgBox(meldung)
                    End If
                    Exit Try
                End If

                objID = ModulProvision.IDObjektAgenturIstBuchungen 'AgenturBuchungenNeuSYS
            End If

            ' If the definition cannot be loaded, the whole body is skipped and Nothing is
            ' returned without a message.
            defBuchungen = applikation.getObjektDefinition(objID)

            'selektiere Basis-Buchung
            If Not (defBuchungen Is Nothing) Then

                'Lade direkt, wenn Summary-Buchung nicht ausreicht (= effektiver Stand)
                If (Not flagImmerAbgleichen AndAlso
                    (provArt = ModulProvision.typProvisionsArt.Einmalprovision Or
                     (IDReferenzBuchung <> "" And referenzStatus = ModulProvision.typReferenzStatus.nachbuchung))) Or
                   importOhneAbgleich Then
                    ' Skipping the lookup leaves buchung Nothing, so a new row is created. This
                    ' happens for Einmalprovision and for nachbuchung references unless
                    ' flagImmerAbgleichen forces matching, and on every call with
                    ' importOhneAbgleich; the VB Or/And operators here evaluate all operands.
                    buchung = Nothing
                Else

                    ' Matches on kind, reference, contract and period as built by
                    ' getBuchungSelektion. A failed load ends the call with Nothing, while no
                    ' match leaves buchung Nothing and leads to a new record.
                    selBuchung = getBuchungSelektion(vertrag.actID, vonZeitraum, provArt, IDVUAbrechnung, vertrag.actVertragsnummer, IDReferenzBuchung, referenzStatus)

                    If Not (applikation.loadRecordSel(buchung,
                                                  defBuchungen.actHauptGruppe,
                                                  "*",
                                                  selBuchung)) Then
                        Exit Try
                    End If
                End If

                ' A deleted match does not count as new for isNew, but it is still rebuilt in the
                ' branch below.
                isNew = (buchung Is Nothing)

                If isNew OrElse buchung.getDeleted Then

                    'Vollständig neuen Record anlegen
                    If isNew Then

                        buchung = ModulObjektRecordset.newObjektRecord(applikation, defBuchungen, "", 1)

                        If buchung Is Nothing Then
                            Exit Try
                        End If

                    Else
                        ' Restoring a deleted Ist row clears its text and amount first, so old
                        ' values do not survive. A restored Soll row keeps its Betrag, which the
                        ' Soll-mode branch below reads back as istBetrag.
                        If (buchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen) Then 'AgenturBuchungenNeuSYS
                            buchung.setValue("Buchungstext", "")
                            buchung.setValue("Betrag", 0)
                        End If

                        ' Restoration overwrites the deletion marker and sets system_idObject to
                        ' objID, so a deleted row of the other definition comes back as the
                        ' requested Soll or Ist kind. flagNewBuchung then makes saveAgenturBuchung
                        ' rebuild the broker rows just as for a new record.
                        buchung.setValue("system_delete_at", #1/1/1800#)
                        buchung.setValue("system_idObject", objID)

                        '--------------------------------
                        'durch Wiederholung
                        flagNewBuchung = True
                        '--------------------------------

                    End If

                    If flagDefaultSollBuchung Then

                        ' For hint kinds in Soll mode the amount is stored as Betrag with a zero
                        ' target, so updateStatus later reports istOhneSoll whenever betrag is
                        ' non-zero.
                        If (provArt = ModulProvision.typProvisionsArt.HinweisAllgemein Or
                            provArt = ModulProvision.typProvisionsArt.HinweisAP Or
                            provArt = ModulProvision.typProvisionsArt.HinweisBP) Then

                            sollBetrag = 0
                            istBetrag = betrag

                        Else

                            ' Soll mode keeps whatever actual amount the row already has. Example:
                            ' a restored Ist row had its Betrag cleared to 0 above, so istBetrag
                            ' is 0; a restored Soll row with Betrag 80 keeps 80.
                            sollBetrag = betrag

                            If buchung Is Nothing Then
                                istBetrag = 0
                            Else
                                istBetrag = nzDbl(buchung.getValue("Betrag"))
                            End If


                        End If

                    Else
                        'sollBetrag kommt über Parameter
                        sollBetrag = initSollBetrag
                        ' In Ist mode the target comes from initSollBetrag, which is 0 by default,
                        ' and the actual amount from betrag.
                        istBetrag = betrag
                    End If

                Else


                    ' For an existing, undeleted row in Soll mode only the target changes to
                    ' betrag; the stored actual amount is kept.
                    If flagDefaultSollBuchung Then

                        'Standard-Update
                        sollBetrag = betrag
                        istBetrag = nzDbl(buchung.getValue("Betrag"))

                        If buchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturIstBuchungen Then 'Istbuchung

                            ' An Ist row whose Status is 1 is returned as it is, without any write
                            ' or broker update.
                            If CInt(buchung.getValue("Status")) = 1 Then

                                insertAgenturBuchung = buchung
                                Exit Try

                            End If

                            ' For other Ist rows only SollBetrag and Vorgang are written below;
                            ' the header stays untouched.
                            flagKopfdaten = False

                        End If

                    Else
                        istBetrag = betrag

                        ' An existing Soll row that receives an Ist amount is turned into an Ist
                        ' row by switching system_idObject. It keeps its previous SollBetrag as
                        ' the target.
                        If (buchung.actDefinition.actIDObjekt = ModulProvision.IDObjektAgenturSollBuchungen) Then 'Sollbuchung

                            buchung.setValue("system_idObject", objID)
                            sollBetrag = nzDbl(buchung.getValue("SollBetrag")) 'Übernehme bisherigen Sollstand

                        Else

                            ' Both amounts pass through betragRunden before the comparison, so
                            ' only differences that survive rounding block the update. In that
                            ' case the call ends with Nothing and the message in meldung.
                            If betragRunden(istBetrag) <> betragRunden(nzDbl(buchung.getValue("Betrag"))) Then
                                'Abgeglichene Ist-Buchungen können diesbzgl. nicht manipuliert werden
                                meldung = "Betrag von Ist-Buchung " &
                                    "(Vertragsnummer: " & vertrag.actVertragsnummer &
                                    "; Von: " & vonZeitraum.ToShortDateString() &
                                    "; Art: " & getProvArtKlartext(provArt) & ") kann nicht geändert werden!"
                                If inklFehlermeldung Then
                                    aBMsgBox(meldung)
                                End If
                                Exit Try
                            End If

                            ' The row's header is kept and its target is replaced by
                            ' initSollBetrag.
                            sollBetrag = initSollBetrag
                            flagKopfdaten = False

                        End If

                    End If

                End If

                ' Header fields are copied from the contract and the parameters. Buchungstext is
                ' replaced only when buchungInfo is non-empty, while Info is always overwritten,
                ' even with an empty string.
                If flagKopfdaten Then

                    'Kopfdaten
                    If buchungInfo <> "" Then
                        buchung.setValue("Buchungstext", buchungInfo)
                    End If

                    buchung.setValue("Info", betragInfo)

                    '******************************************************************
                    'gleich wie in AGK 
                    buchung.setValue("IDVU", vertrag.actIDVU) 'aus Pool-Vertrag (egal ob Adress-Kopf verbunden)
                    buchung.setValue("IDVUAbrechnung", IDVUAbrechnung) 'aus Pool-Vertrag (egal ob Adress-Kopf verbunden)
                    buchung.setValue("Buchungsdatum", buchungsdatum)
                    buchung.setValue("VonZeitraum", vonZeitraum)
                    buchung.setValue("BisZeitraum", bisZeitraum)
                    buchung.setValue("Art", provArt)
                    buchung.setValue("Betrag", istBetrag) 'Ist-Buchung >> Betrag
                    buchung.setValue("IDFormel", IDFormel) 'in AGKSchnittstelle Festlengung auf "aktuelle" Formel
                    buchung.setValue("IDReferenzBuchung", IDReferenzBuchung)
                    buchung.setValue("ReferenzStatus", referenzStatus)
                    buchung.setValue("IDAgentur", vertrag.actIDAgentur)

                    'Formel-Parameter
                    buchung.setValue("IDVertrag", vertrag.actID)
                    buchung.setValue("Vertragsnummer", vertrag.actVertragsnummer)
                    buchung.setValue("IDAdresse", vertrag.actIDAdresse)
                    buchung.setValue("IDHauptSparte", vertrag.actHauptspartenNr)
                    buchung.setValue("IDVermittlerNr", vertrag.actIDVermittlernummer)
                    buchung.setValue("IDMitarbeiter", vertrag.actIDVermittler)
                    ' The contribution level is read from the contract for the booking's start
                    ' date, so it reflects that period rather than the current state.
                    buchung.setValue("Beitragsstand", vertrag.getBeitragsStand(vonZeitraum))

                    ' An account passed in wins. Otherwise AP and BP use their module account
                    ' constants, Einmalprovision uses a fixed literal account ID, and every other
                    ' kind gets an empty account.
                    If (IDKonto = "") Then
                        Select Case provArt
                            Case ModulProvision.typProvisionsArt.AP
                                IDKonto = ModulProvision.IDKontoAP ' AP Erfolg
                            Case ModulProvision.typProvisionsArt.BP
                                IDKonto = ModulProvision.IDKontoBP
                            Case ModulProvision.typProvisionsArt.Einmalprovision
                                IDKonto = "2079338299" ' = "EP"
                            Case Else
                                IDKonto = ""

                        End Select
                    End If

                    buchung.setValue("IDKonto", IDKonto)

                End If

                ' Vorgang and SollBetrag are written in every path, including updates of Ist rows
                ' that skip the header.
                buchung.setValue("Vorgang", vorgang)
                buchung.setValue("SollBetrag", sollBetrag) 'Soll-Buchung >> SollBetrag (nur auf Basis Ist-Stand; keine "Vermittler"-Buchungen davon betroffen)

                ' Passing flagNewBuchung lets saveAgenturBuchung treat a restored row like a new
                ' one when it decides whether to rebuild the broker bookings. The record is
                ' returned only if this save succeeds.
                If Not (saveAgenturBuchung(provisionsabrechnung, buchung, vertrag:=vertrag, aufteilung:=aufteilung, wiederhergestellteAgenturBuchung:=flagNewBuchung, abwProtokollInfo:=abwProtokollInfo)) Then
                    Exit Try
                End If

                insertAgenturBuchung = buchung

            End If

        Catch ex As Exception

            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Snaps the target amount to the actual amount when their difference lies within the billing's
    ''' tolerance, changing sollBetrag by reference. Percent mode example: tolerance 2, ist 100 and
    ''' soll 101.5 give |(1.015 - 1) * 100| = 1.5, so soll becomes 100. Amount mode example:
    ''' tolerance 0.5, ist 100 and soll 100.4 give 0.4, so soll becomes 100. Returns True unless an
    ''' exception occurs; other tolerance types leave sollBetrag unchanged.
    ''' </summary>
    Public Function checkSollBetrag(provisionsAbrechnung As ClassProvisionsabrechnung, istBetrag As Double, ByRef sollBetrag As Double) As Boolean

        Try

            Dim abweichung As Double
            Dim abweichungsTyp As ModulProvision.abweichungsTyp


            abweichungsTyp = provisionsAbrechnung.actAbweichungsTyp
            abweichung = provisionsAbrechnung.actAbweichung

            Select Case abweichungsTyp
                Case ModulProvision.abweichungsTyp.prozent

                    ' With an actual amount of zero the percent test is skipped, so the target
                    ' stays as it is.
                    If istBetrag <> 0 Then 'Schutz vor DivByZero
                        If Math.Abs((sollBetrag / istBetrag - 1) * 100) <= abweichung Then
                            sollBetrag = istBetrag
                        End If
                    End If


                Case ModulProvision.abweichungsTyp.betrag

                    If Math.Abs(istBetrag - sollBetrag) <= abweichung Then
                        sollBetrag = istBetrag
                    End If

            End Select

            checkSollBetrag = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Turns a Soll agency booking into an Ist booking, saves it and then moves its broker rows to
    ''' Ist with vermittlerBuchungenToIst. It returns that function's result, or False when the
    ''' record is not a Soll booking or the save fails.
    ''' </summary>
    Public Function sollNachIst(
                     provisionsabrechnung As ClassProvisionsabrechnung,
                     buchung As ClassObjektRecord,
                     buchungsdatum As Date,
                     buchungsInfo As String) As Boolean

        Try

            If buchung.actDefinition.actIDObjekt <> ModulProvision.IDObjektAgenturSollBuchungen Then 'Sollbuchung
                aBMsgBox("Erwarte Soll-Buchung")
                Exit Try
            End If

            'Zuerst Buchungsart ändern
            '==> sonst erfolgt hier durch saveAgenturBuchung ein neues Load Vermittler-Buchungen!!!
            buchung.setValue("system_idObject", ModulProvision.IDObjektAgenturIstBuchungen)

            Dim sollBetrag As Double
            ' If no actual amount is stored yet, the target becomes the actual amount. Example:
            ' SollBetrag 250 and Betrag 0 give Betrag 250, so updateStatus in the save finds both
            ' equal and sets istGleichSoll.
            sollBetrag = nzDbl(buchung.getValue("SollBetrag"))

            If (nzDbl(buchung.getValue("Betrag")) = 0) Then
                buchung.setValue("Betrag", sollBetrag)
            End If

            'Dann Vermittler-Buchungen auf absolute Basis m.B.v. saveAgenturBuchung umsetzen
            buchung.setValue("buchungsdatum", buchungsdatum)

            ' An empty text keeps the existing Buchungstext.
            If buchungsInfo <> "" Then
                buchung.setValue("buchungstext", buchungsInfo)
            End If

            ' No split is passed, so saveAgenturBuchung only sets the status and writes the
            ' record, without rebuilding broker rows; the existing broker rows are converted
            ' afterwards instead.
            If Not saveAgenturBuchung(provisionsabrechnung, buchung) Then
                Exit Try
            End If

            'Zuletzt Buchungsdaten und andere Ziel-Variablen vergleichen
            sollNachIst = vermittlerBuchungenToIst(provisionsabrechnung, buchung, buchungsdatum, buchungsInfo)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    'L06S
    Public Function vermittlerBuchungenToIst(
                     provisionsabrechnung As ClassProvisionsabrechnung,
                     agenturBuchung As ClassObjektRecord,
                     buchungsdatum As Date,
                     buchungsInfo As String) As Boolean

        ' Loads all broker Soll rows that reference the agency booking's instance ID and rewrites
        ' each one to the broker Ist definition, with a new booking date and optional text. Rows
        ' are updated one by one, and a failed update stops the loop and returns False, leaving
        ' the earlier rows already written. Returns True when all rows, or none, were updated.
        Try

            Dim flagSR_Buchung As Boolean

            ' Records whether the agency booking itself is on the agency Stornoreserve account,
            ' which changes the date rule below.
            flagSR_Buchung = (nzStr(agenturBuchung.getValue("IDKonto")) = ModulProvision.IDKontoSRAgentur) 'Stornoreserve

            Dim defVermittlerBuchungen As ClassObjektDefinition
            defVermittlerBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerSollBuchungen) 'VermittlerBuchungenNeu

            Dim orderby As String
            Dim selVermittler As String

            'Soll-Sätze nachladen
            orderby = "system_idObject,IDKonto,VonZeitraum,Buchungsdatum"

            ' Quotes in the instance ID are doubled for the SQL literal.
            selVermittler = "IDReferenzBuchung='" & Replace(agenturBuchung.actIDInstanz, "'", "''") & "'"

            Dim vermittlerBuchungen As ClassObjektRecordset
            vermittlerBuchungen = provisionsabrechnung.actApplikation.loadRecords(defVermittlerBuchungen, orderby, selVermittler)

            ' A failed load returns False, while an empty recordset just skips the loop and
            ' returns True.
            If vermittlerBuchungen Is Nothing Then
                Exit Try
            End If

            Dim vermittlerBuchung As ClassObjektRecord
            Dim buchungsdatumUpd As Date

            For Each vermittlerBuchung In vermittlerBuchungen

                ' Broker Stornoreserve rows keep their own VonZeitraum as booking date, which
                ' updateVermittlerBuchungen may have shifted by the liability period. This applies
                ' unless reserves are booked directly or the agency row is itself a reserve
                ' booking; all other rows take the given buchungsdatum. Not binds tighter than And
                ' here, so each Not applies to one term only.
                If nzStr(vermittlerBuchung.getValue("IDKonto")) = ModulProvision.IDKontoSRVermittler And Not provisionsabrechnung.actSRDirektbuchen And Not flagSR_Buchung Then 'Stornoreserve
                    buchungsdatumUpd = CType(vermittlerBuchung.getValue("VonZeitraum"), Date)
                Else
                    buchungsdatumUpd = buchungsdatum
                End If

                ' Switching system_idObject moves the row to the broker Ist definition.
                vermittlerBuchung.setValue("system_idObject", ModulProvision.IDObjektVermittlerIstBuchungen)
                vermittlerBuchung.setValue("Buchungsdatum", buchungsdatumUpd)

                If buchungsInfo <> "" Then
                    vermittlerBuchung.setValue("buchungstext", buchungsInfo)
                End If

                If Not vermittlerBuchung.update() Then
                    Exit Try
                End If

            Next

            vermittlerBuchungenToIst = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Accepts an Ist agency booking as it is by setting its target to its actual amount, so that
    ''' updateStatus in saveAgenturBuchung yields istGleichSoll. Returns True at once when Status is
    ''' already 1, and False when the row is not an Ist booking. No split is passed, so broker rows
    ''' are not rebuilt.
    ''' </summary>
    Public Function istAkzeptieren(
                provisionsabrechnung As ClassProvisionsabrechnung,
                buchung As ClassObjektRecord) As Boolean

        Try

            If buchung.actDefinition.actIDObjekt <> ModulProvision.IDObjektAgenturIstBuchungen Then 'Ist-Buchung
                aBMsgBox("Erwarte Ist-Buchung")
                Exit Try
            End If

            If CType(buchung.getValue("status"), Integer) = 1 Then
                istAkzeptieren = True
                Exit Try
            End If

            Dim sollBetrag As Double
            sollBetrag = nzDbl(buchung.getValue("Betrag"))
            buchung.setValue("SollBetrag", sollBetrag, True)

            istAkzeptieren = saveAgenturBuchung(provisionsabrechnung, buchung)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    'L07S
    Public Function saveAgenturBuchung(
                     provisionsabrechnung As ClassProvisionsabrechnung,
                     buchung As ClassObjektRecord,
                     Optional vertrag As ClassVertrag = Nothing,
                     Optional aufteilung As ClassVermittlerAufteilung = Nothing,
                     Optional wiederhergestellteAgenturBuchung As Boolean = False,
                     Optional abwProtokollInfo As String = "") As Boolean

        ' Writes an agency booking with a freshly computed Status and, under the conditions below,
        ' regenerates its broker bookings. Returns True only if every write succeeds;
        ' insertAgenturBuchung, sollNachIst and istAkzeptieren all save through it.
        saveAgenturBuchung = False

        Try

            ' An empty protocol text falls back to "Provisionsmodul", and the same text is passed
            ' on to the broker bookings.
            If abwProtokollInfo = "" Then
                abwProtokollInfo = "Provisionsmodul"
            End If

            Dim defID As String
            Dim istNew As Boolean

            ' Both values are read before the update, so the decision below uses the state the
            ' record had before this save.
            istNew = buchung.isNew
            defID = buchung.actDefinition.actIDObjekt

            'Update Agentur-Buchung durchführen (inkl. neuem Status)
            updateStatus(buchung)

            ' updateStatus runs first so that the Status it sets is stored by this same update.
            If Not buchung.update(abwProtokollInfo) Then
                Exit Try
            End If

            'Vermittler-Buchungen bei Soll-Buchung, neuer oder wiederhergestellter Agentur-Buchung neu aufteilen
            If (Not aufteilung Is Nothing) And
               (defID = ModulProvision.IDObjektAgenturSollBuchungen Or
                istNew Or
                wiederhergestellteAgenturBuchung) And Not provisionsabrechnung.actIsLimited Then

                ' Broker rows are rebuilt only when a split was passed, the record is of the Soll
                ' definition or is new or restored, and the billing is not limited. The And/Or
                ' operators here do not short-circuit, so every part is evaluated.
                If Not updateVermittlerBuchungen(provisionsabrechnung, aufteilung, buchung, vertrag, abwProtokollInfo) Then
                    Exit Try
                End If

            End If

            saveAgenturBuchung = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    'sollBetrag und Status
    Public Sub updateStatus(buchung As ClassObjektRecord)

        ' Sets Status from system_idObject rather than from the loaded definition, so a record
        ' whose type was just switched is classified as its new kind. Ist rows compare their
        ' rounded SollBetrag and Betrag, Soll rows get Status cleared, and any other object ID
        ' shows a message and leaves Status unchanged.
        Try

            Dim sollBetrag As Double
            Dim istBetrag As Double
            Dim status As ModulProvision.buchungAbgleichStatus

            Dim idObject As String

            idObject = nzStr(buchung.getValue("system_idObject"))

            If idObject = ModulProvision.IDObjektAgenturIstBuchungen Then 'AgenturBuchungenIstSYS

                'sichere Abgleich
                istBetrag = betragRunden(nzDbl(buchung.getValue("Betrag")))
                sollBetrag = betragRunden(nzDbl(buchung.getValue("SollBetrag")))

                ' The zero-target test comes first. Examples: Soll 0, Ist 50 gives istOhneSoll;
                ' Soll 100, Ist 80 gives istKleinerSoll; Soll 100, Ist 120 gives istGrößerSoll;
                ' Soll 0, Ist 0 gives istGleichSoll.
                If sollBetrag = 0 And istBetrag <> 0 Then
                    status = buchungAbgleichStatus.istOhneSoll

                ElseIf sollBetrag > istBetrag Then
                    status = buchungAbgleichStatus.istKleinerSoll

                ElseIf sollBetrag < istBetrag Then
                    status = buchungAbgleichStatus.istGrößerSoll

                Else
                    status = buchungAbgleichStatus.istGleichSoll

                End If

                buchung.setValue("Status", status)

            ElseIf idObject = ModulProvision.IDObjektAgenturSollBuchungen Then 'AgenturBuchungenSYS
                buchung.setValue("Status", Nothing)
            Else
                aBMsgBox("Ungültige Agentur-Buchung")
            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    'L10
    Public Function updateVermittlerBuchungen(
            provisionsabrechnung As ClassProvisionsabrechnung,
            aufteilung As ClassVermittlerAufteilung,
            agenturBuchung As ClassObjektRecord,
            vertrag As ClassVertrag,
            Optional abwProtokollInfo As String = "") As Boolean

        ' Recomputes the broker rows for one agency booking from the split. Old rows referencing
        ' it are deleted, then one row is written per broker with a non-zero amount, optionally
        ' split into a reduced amount and a Stornoreserve row. Any remainder above 0.01 becomes a
        ' row for the agency itself. The target definition is broker Ist for Ist agency bookings
        ' and broker Soll for Soll ones, and the function returns True only if every step
        ' succeeds; a failure midway leaves the rows written so far.
        Try

            Dim vermittler As ClassVermittlerStruktur

            ' The booking date may be empty; it is passed on to the broker rows as a nullable
            ' value.
            Dim buchungsdatum As Date? = agenturBuchung.getValue("Buchungsdatum")

            'Loeschen der bisherigen Records
            Dim defVermittlerBuchungen As ClassObjektDefinition

            defVermittlerBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerSollBuchungen) 'VermittlerBuchungenNeu


            Dim selVermittler As String
            selVermittler = "IDReferenzBuchung='" & Replace(agenturBuchung.actIDInstanz, "'", "''") & "'"

            ' Deleting first means repeated calls do not pile up rows, though
            ' insertVermittlerBuchung can still find a matching row marked deleted and reuse it.
            If Not (provisionsabrechnung.actApplikation.deleteRecordsx(defVermittlerBuchungen, selVermittler)) Then
                Exit Try
            End If

            'Calculate Vermittler Buchungen
            Dim defVermittlerBuchungenZiel As ClassObjektDefinition
            Dim objIDVermittlerBuchungen As String
            Dim agenturBetrag As Double
            Dim konto As String
            Dim konto_VermittlerBuchung As String
            Dim vonZeitraum As Date
            Dim bisZeitraum As Date
            Dim provArt As ModulProvision.typProvisionsArt
            Dim memoBaBe As String

            Dim summeVermittlerBetrag As Double
            Dim agenturAnteilProzent As Double

            ' agenturBetrag is the base for the percentage shares and for the agency remainder
            ' below.
            agenturBetrag = getAgenturBetrag(agenturBuchung)

            Select Case agenturBuchung.actDefinition.actIDObjekt

                Case ModulProvision.IDObjektAgenturIstBuchungen 'Ist-Buchung

                    'Vermittlerbuchungen anpassen
                    objIDVermittlerBuchungen = ModulProvision.IDObjektVermittlerIstBuchungen

                Case ModulProvision.IDObjektAgenturSollBuchungen 'Soll-Buchung

                    'Vermittlerbuchungen anlegen
                    objIDVermittlerBuchungen = ModulProvision.IDObjektVermittlerSollBuchungen

                Case Else

                    aBMsgBox("Ungültige Agentur-Buchung")
                    Exit Try

            End Select

            summeVermittlerBetrag = 0

            defVermittlerBuchungenZiel = provisionsabrechnung.actApplikation.getObjektDefinition(objIDVermittlerBuchungen)

            provArt = agenturBuchung.getValue("Art")
            konto = nzStr(agenturBuchung.getValue("IDKonto"))
            vonZeitraum = agenturBuchung.getValue("VonZeitraum")
            bisZeitraum = agenturBuchung.getValue("BisZeitraum")

            ' Agency reserve bookings are posted to the broker reserve account; all other accounts
            ' pass through unchanged.
            If konto = ModulProvision.IDKontoSRAgentur Then
                konto_VermittlerBuchung = ModulProvision.IDKontoSRVermittler 'Stornoreserve
            Else
                konto_VermittlerBuchung = konto
            End If

            ' Marks the calculation info as manual when the split was entered by hand.
            memoBaBe = "Prozentsatz"
            If aufteilung.actIstManuelleAufteilung Then
                memoBaBe &= " (manuell)"
            End If

            For Each vermittler In aufteilung.actAufteilungen

                'wird pro Provision angelegt
                Dim berechnung As ClassBerechnung

                ' Without a stored calculation, a broker with percentage 0 is treated as a fixed
                ' amount, and otherwise the percentage is the starting value.
                If vermittler.actBerechnung Is Nothing Then
                    If vermittler.actProzent = 0 Then
                        berechnung = New ClassBerechnung(vermittler.actBetrag, "Vermittler-Provision", memoBaBe)
                    Else
                        berechnung = New ClassBerechnung(vermittler.actProzent, "Vermittler-Provision", memoBaBe)
                    End If
                Else
                    berechnung = New ClassBerechnung(vermittler.actBerechnung)
                End If

                'Wenn eine Agentur-Provisions-Anpassung erfolgt, wird der Prozentsatz für den
                'Mitarbeiter so angepasst, dass er auf die angepasste Agentur-Provision berechnet
                'werden kann.
                If vermittler.actProzent <> 0 Then
                    ' Percentage shares are scaled by mulDiv with agenturBetrag and 100 so that
                    ' they apply to the current agency amount; fixed amounts are used as they are.
                    berechnung.mulDiv(agenturBetrag, 100, "Vermittler-Anteil")
                End If

                ' The sum is taken before rounding, so the agency remainder below is computed from
                ' the unrounded broker amounts.
                summeVermittlerBetrag = summeVermittlerBetrag + berechnung.getBetrag()
                berechnung.runden() 'sicher ist sicher

                ' Zero amounts produce no broker row.
                If berechnung.getBetrag() <> 0 Then

                    ' And binds tighter than Or. A single row is therefore written when the broker
                    ' has no reserve, when the liability period is 0 and reserves without it are
                    ' not booked, when the kind is not AP, or when the agency row is itself a
                    ' reserve booking; otherwise the amount is split into two rows.
                    If (vermittler.actStornoreserve = 0) Or (aufteilung.actStornoHaftungszeit = 0) And Not provisionsabrechnung.actSRBuchenOhneHaftungszeit Or Not (provArt = ModulProvision.typProvisionsArt.AP) Or
                        (konto = ModulProvision.IDKontoSRAgentur) Then 'Stornoreserve, da schon doppelte Berechnungsgrundlage
                        If insertVermittlerBuchung(agenturBuchung, vermittler, defVermittlerBuchungenZiel, berechnung.getBetrag(), konto_VermittlerBuchung, vonZeitraum, bisZeitraum, buchungsdatum, berechnung.actInfo, "", abwProtokollInfo) Is Nothing Then
                            Exit Try
                        End If
                    Else

                        Dim vonZeitraumSR As Date
                        Dim buchungsdatumSR As Date?

                        Dim berechnungSR As ClassBerechnung
                        berechnungSR = New ClassBerechnung(berechnung)
                        ' Example: a reserve of 10 gives calcProzente(90) for the main row on the
                        ' normal account and calcProzente(10) for the reserve row on the broker
                        ' reserve account, each rounded separately.
                        berechnungSR.calcProzente(100 - vermittler.actStornoreserve, "Betrag abzgl. Stornoreserve")
                        berechnungSR.runden()

                        If insertVermittlerBuchung(agenturBuchung, vermittler, defVermittlerBuchungenZiel, berechnungSR.getBetrag(), konto_VermittlerBuchung, vonZeitraum, bisZeitraum, buchungsdatum, berechnungSR.actInfo, "", abwProtokollInfo) Is Nothing Then
                            Exit Try
                        End If

                        ' With direct booking the reserve row uses the original period and date.
                        ' Otherwise its VonZeitraum moves forward by actStornoHaftungszeit months,
                        ' for example 6, and its booking date becomes that shifted date only if
                        ' the agency booking had one.
                        If provisionsabrechnung.actSRDirektbuchen Then
                            vonZeitraumSR = vonZeitraum
                            buchungsdatumSR = buchungsdatum
                        Else
                            vonZeitraumSR = vonZeitraum.AddMonths(aufteilung.actStornoHaftungszeit)
                            buchungsdatumSR = If((buchungsdatum Is Nothing),
                                                    CType(Nothing, Date?),
                                                    New Date?(vonZeitraumSR)
                                                )
                        End If

                        berechnungSR = New ClassBerechnung(berechnung)
                        berechnungSR.calcProzente(vermittler.actStornoreserve, "Stornoreserve")
                        berechnungSR.runden()

                        ' The reserve row uses vonZeitraumSR as both the start and the end of its
                        ' period.
                        If insertVermittlerBuchung(agenturBuchung, vermittler, defVermittlerBuchungenZiel, berechnungSR.getBetrag(), ModulProvision.IDKontoSRVermittler, vonZeitraumSR, vonZeitraumSR, buchungsdatumSR, berechnungSR.actInfo, "", abwProtokollInfo) Is Nothing Then
                            Exit Try
                        End If

                    End If
                End If

            Next

            Dim agenturAnteilVermittlerBuchung As ClassBerechnung

            ' The agency remainder is agenturBetrag minus the unrounded broker sum.
            agenturAnteilVermittlerBuchung = New ClassBerechnung(agenturBetrag, "Agentur-Anteil berechnen", "Gesamt-Provision")
            agenturAnteilVermittlerBuchung.subtract(summeVermittlerBetrag, "Vermittler-Provisionen abziehen")

            If agenturBetrag > 0 Then
                ' Example: agenturBetrag 1000 and brokers summing 700 give a remainder of 300 and
                ' an agenturAnteilProzent of 30. For an agenturBetrag of zero or below, the
                ' percentage stays 0.
                agenturAnteilProzent = agenturAnteilVermittlerBuchung.getBetrag() * 100 / agenturBetrag
            End If

            agenturAnteilVermittlerBuchung.runden()

            ' Only a remainder above 0.01 in absolute value, positive or negative, is booked. It
            ' goes to a broker structure built for the agency, with IDAgentur as the employee ID.
            If Math.Abs(agenturAnteilVermittlerBuchung.getBetrag()) > 0.01 Then

                'ClassVermittlerStruktur exakt für Agentur-Anteil
                Dim idMitarbeiter As String
                idMitarbeiter = nzStr(agenturBuchung.getValue("IDAgentur"))

                vermittler = New ClassVermittlerStruktur(
                                 Nothing,
                                 idMitarbeiter,
                                 vonZeitraum,
                                 bisZeitraum,
                                 agenturAnteilProzent,
                                 agenturAnteilVermittlerBuchung.getBetrag(),
                                 agenturAnteilVermittlerBuchung)

                If insertVermittlerBuchung(agenturBuchung, vermittler, defVermittlerBuchungenZiel, agenturAnteilVermittlerBuchung.getBetrag(), konto_VermittlerBuchung, vonZeitraum, bisZeitraum, buchungsdatum, agenturAnteilVermittlerBuchung.actInfo, "", abwProtokollInfo) Is Nothing Then
                    Exit Try
                End If

            End If

            updateVermittlerBuchungen = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes one broker booking for an agency booking. It reuses the row that loadRecordSel finds
    ''' for the same reference, employee and account, so repeated calls update that row rather than
    ''' adding one. Descriptive fields are copied from the agency booking, while amount, account,
    ''' period and date come from the parameters. Returns the saved record or Nothing.
    ''' </summary>
    Public Function insertVermittlerBuchung(
                     agenturBuchung As ClassObjektRecord,
                     vermittler As ClassVermittlerStruktur, 'Enth. Spezialfälle für Agentur, Bestandsverw. und Vermittler 
                     defVermittlerBuchungenNeu As ClassObjektDefinition,
                     betrag As Double,
                     IDKonto As String,
                     vonZeitraum As Date,
                     bisZeitraum As Date,
                     buchungsdatum As Date?,
                     beitragInfo As String,
                     Optional buchungstext As String = "",
                     Optional abwProtokollInfo As String = "") As ClassObjektRecord

        Dim vermittlerBuchung As ClassObjektRecord = Nothing

        Dim selVermittler As String

        Try

            If abwProtokollInfo = "" Then
                abwProtokollInfo = "Provisionsmodul"
            End If

            ' An empty text falls back to the agency booking's Buchungstext.
            If buchungstext = "" Then
                buchungstext = nzStr(agenturBuchung.getValue("Buchungstext"))
            End If

            selVermittler = "IDReferenzBuchung='" & Replace(agenturBuchung.actIDInstanz, "'", "''") &
                            "' AND IDMitarbeiter='" & Replace(vermittler.actIDVermittler, "'", "''") &
                            "' AND IDKonto='" & Replace(IDKonto, "'", "''") & "'"

            If Not (agenturBuchung.actApplikation.loadRecordSel(vermittlerBuchung,
                                                          defVermittlerBuchungenNeu.actHauptGruppe,
                                                          "*",
                                                          selVermittler)) Then

                Exit Try
            End If

            If Not vermittlerBuchung Is Nothing Then

                ' A matching row that carries a settlement ID and is not deleted counts as settled
                ' and blocks the write with a message; a deleted settled row may still be reused.
                If nzStr(vermittlerBuchung.getValue("IDAbrechnung")) <> "" Then
                    If Not vermittlerBuchung.getDeleted() Then
                        aBMsgBox("Unerwartete abgerechnete Vermittler-Buchung")
                        Exit Try
                    End If
                End If

                ' The reused row is switched to the target definition. system_delete_at is cleared
                ' and IDAbrechnung emptied below, which revives a deleted row as unsettled.
                vermittlerBuchung.setValue("system_idObject", defVermittlerBuchungenNeu.actIDObjekt)
            Else

                vermittlerBuchung = ModulObjektRecordset.newObjektRecord(agenturBuchung.actApplikation, defVermittlerBuchungenNeu, "", 1)

                If vermittlerBuchung Is Nothing Then
                    Exit Try
                End If
            End If

            'zur Sicherheit
            vermittlerBuchung.setValue("system_delete_at", Nothing)

            'alle identisch zu agenturBuchung
            vermittlerBuchung.setValue("IDAbrechnung", "") 'Vermittlerbuchungen.IDAbrechnung werden erst bei der Abrechnung belegt
            vermittlerBuchung.setValue("IDReferenzBuchung", agenturBuchung.actIDInstanz)
            vermittlerBuchung.setValue("Buchungstext", buchungstext)
            vermittlerBuchung.setValue("Vertragsnummer", nzStr(agenturBuchung.getValue("Vertragsnummer")))
            vermittlerBuchung.setValue("IDAdresse", nzStr(agenturBuchung.getValue("IDAdresse")))
            vermittlerBuchung.setValue("IDVU", nzStr(agenturBuchung.getValue("IDVU")))
            vermittlerBuchung.setValue("IDVUAbrechnung", nzStr(agenturBuchung.getValue("IDVUAbrechnung")))
            vermittlerBuchung.setValue("IDAgentur", nzStr(agenturBuchung.getValue("IDAgentur")))
            vermittlerBuchung.setValue("IDVertrag", nzStr(agenturBuchung.getValue("IDVertrag")))
            vermittlerBuchung.setValue("IDVermittlerNr", nzStr(agenturBuchung.getValue("IDVermittlerNr")))
            vermittlerBuchung.setValue("IDHauptSparte", nzStr(agenturBuchung.getValue("IDHauptSparte")))
            ' nzInt stores the kind as an integer, as taken from the agency booking.
            vermittlerBuchung.setValue("Art", nzInt(agenturBuchung.getValue("Art")))
            vermittlerBuchung.setValue("Buchungsdatum", buchungsdatum)

            vermittlerBuchung.setValue("IDMitarbeiter", vermittler.actIDVermittler)

            Dim IDFormel As String
            If vermittler.actFormel Is Nothing Then
                IDFormel = ""
            Else
                IDFormel = vermittler.actFormel.actID
            End If
            vermittlerBuchung.setValue("IDFormel", IDFormel)

            vermittlerBuchung.setValue("Info", beitragInfo)

            ' CStr formats with the current culture, so 12.5 percent is stored as "12.5%" or
            ' "12,5%" depending on the locale; fixed-amount rows store "0%".
            vermittlerBuchung.setValue("Berechnungsinfo", CStr(vermittler.actProzent) & "%")

            vermittlerBuchung.setValue("VonZeitraum", vonZeitraum)
            vermittlerBuchung.setValue("BisZeitraum", bisZeitraum)

            vermittlerBuchung.setValue("IDKonto", IDKonto)
            vermittlerBuchung.setValue("Betrag", betrag) 'erhält Ist-Betrag

            If Not vermittlerBuchung.update(abwProtokollInfo) Then 'Nicht updateEx!!!
                Exit Try
            End If

            insertVermittlerBuchung = vermittlerBuchung

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    Public Function insertVermittlerBuchungEx(
                        provisionsabrechnung As ClassProvisionsabrechnung,
                        buchungstext As String,
                        vertragsnummer As String,
                        IDAgentur As String,
                        IDVU As String,
                        IDVertrag As String,
                        buchungsdatum As Date,
                        IDVermittler As String,
                        IDKonto As String,
                        betrag As Double,
                        IDAbrechnung As String,
                        IDAdresse As String,
                        IDHauptSparte As String) As ClassObjektRecord


        ' Creates a manual broker Ist booking that has no agency reference. It is always of kind
        ' Einmalprovision, its period starts and ends on the booking date, and the settlement ID
        ' is already set. No lookup is done, so each call adds a new row; returns the saved record
        ' or Nothing.
        insertVermittlerBuchungEx = Nothing

        Try

            Dim defVermittlerBuchungen As ClassObjektDefinition

            defVermittlerBuchungen = provisionsabrechnung.actApplikation.getObjektDefinition(ModulProvision.IDObjektVermittlerIstBuchungen) 'vermittlerBuchungen

            Dim vermittlerBuchung As ClassObjektRecord

            vermittlerBuchung = ModulObjektRecordset.newObjektRecord(provisionsabrechnung.actApplikation, defVermittlerBuchungen, "", 1)

            If vermittlerBuchung Is Nothing Then
                Exit Try
            End If

            vermittlerBuchung.setValue("IDReferenzBuchung", "")
            vermittlerBuchung.setValue("Buchungstext", buchungstext)
            vermittlerBuchung.setValue("Vertragsnummer", vertragsnummer)
            vermittlerBuchung.setValue("IDAdresse", IDAdresse)
            vermittlerBuchung.setValue("IDVU", IDVU)
            vermittlerBuchung.setValue("IDAgentur", IDAgentur)
            vermittlerBuchung.setValue("IDVertrag", IDVertrag)
            vermittlerBuchung.setValue("IDHauptSparte", IDHauptSparte)
            vermittlerBuchung.setValue("Art", ModulProvision.typProvisionsArt.Einmalprovision)
            vermittlerBuchung.setValue("Buchungsdatum", buchungsdatum)

            vermittlerBuchung.setValue("IDAbrechnung", IDAbrechnung)

            vermittlerBuchung.setValue("IDMitarbeiter", IDVermittler)

            vermittlerBuchung.setValue("IDFormel", "")

            vermittlerBuchung.setValue("Info", "Manuell")
            vermittlerBuchung.setValue("Berechnungsinfo", "")

            vermittlerBuchung.setValue("VonZeitraum", buchungsdatum)
            vermittlerBuchung.setValue("BisZeitraum", buchungsdatum)

            vermittlerBuchung.setValue("IDKonto", IDKonto)

            vermittlerBuchung.setValue("Betrag", betrag)

            If Not vermittlerBuchung.update("Provisionsmodul") Then 'Nicht: updateEx()!!!
                Exit Try
            End If

            insertVermittlerBuchungEx = vermittlerBuchung

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Looks up VonZeitraum for the selection with VonZeitraum as the sort order, so the first
    ''' value dlookupSel returns is the earliest one; a failed lookup returns Nothing.
    ''' </summary>
    Public Function getMinVonZeitraum(
                     applikation As ClassApplikation,
                     defBuchungen As ClassObjektDefinition,
                     sel As String) As Date?

        getMinVonZeitraum = Nothing

        Try

            Dim result As Object = Nothing

            If Not applikation.dlookupSel(defBuchungen, "VonZeitraum", sel, result, Nothing, "VonZeitraum") Then
                Exit Try
            End If

            getMinVonZeitraum = result

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as getMinVonZeitraum, but with BisZeitraum sorted descending, so the value
    ''' returned is the latest end date.
    ''' </summary>
    Public Function getMaxBisZeitraum(
                     applikation As ClassApplikation,
                     defBuchungen As ClassObjektDefinition,
                     sel As String) As Date?

        getMaxBisZeitraum = Nothing

        Try

            Dim result As Object = Nothing

            If Not applikation.dlookupSel(defBuchungen, "BisZeitraum", sel, result, Nothing, "BisZeitraum DESC") Then
                Exit Try
            End If

            getMaxBisZeitraum = result

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Reports whether any settled broker Ist booking belongs to the agency booking or to bookings
    ''' that reference it, optionally with a message saying it cannot be deleted. Returns False when
    ''' nothing is found or on error.
    ''' </summary>
    Public Function checkAbgerechneteBuchungenVorhanden(
                        applikation As ClassApplikation,
                        IDAgenturBuchung As String,
                        inklMeldung As Boolean) As Boolean

        Dim idList As String = ""

        checkAbgerechneteBuchungenVorhanden = False

        Try

            Dim selAgenturBuchung As String
            Dim agenturBuchungen As ClassDbRecordList
            Dim agenturBuchung As ClassDbRecord

            '1) Selektion der Agentur-Buchung und ihrer Rückbuchungen
            selAgenturBuchung = "system_ID='" & Replace(IDAgenturBuchung, "'", "''") &
                                "' OR IDReferenzBuchung='" & Replace(IDAgenturBuchung, "'", "''") & "'"

            ' Loads the booking itself and every booking whose IDReferenzBuchung points to it.
            agenturBuchungen = applikation.loadRecords(
                                        ModulProvision.IDObjektAgenturBuchungenBasis,
                                        "system_ID",
                                        selAgenturBuchung, "")

            '2) IDs der Agentur-Buchungen sammeln
            For Each agenturBuchung In agenturBuchungen

                If idList <> "" Then
                    idList = idList & ","
                End If

                ' Builds a quoted, comma-separated list for the IN clause. Example: booking A with
                ' one referencing booking B gives 'A','B'.
                idList = idList & "'" & Replace(nzStr(agenturBuchung.getValue("system_ID", True)), "'", "''") & "'"

            Next

            ' With no bookings found there is nothing to check, and False is returned.
            If idList = "" Then
                Exit Try
            End If

            '3) Alle abgerechneten Vermittlerbuchungen zählen

            Dim selVermittlerBuchungen As String
            Dim countVermittlerBuchungen As Integer

            ' A broker row counts as settled when its IDAbrechnung is not NULL.
            selVermittlerBuchungen = "IDReferenzBuchung IN (" & idList & ") AND NOT IDAbrechnung IS NULL"

            countVermittlerBuchungen = applikation.getCount(
                                            ModulProvision.IDObjektVermittlerIstBuchungen,
                                            selVermittlerBuchungen)

            If countVermittlerBuchungen > 0 Then

                checkAbgerechneteBuchungenVorhanden = True

                If inklMeldung Then
                    aBMsgBox("Es existieren bereits abgerechnete Vermittler-Buchungen. " &
                             "Diese Buchung kann daher nicht gelöscht werden.")
                End If

            End If


        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Maps a kind to its display label. BP is shown as "Folge", and any kind not listed returns
    ''' "unbekannt".
    ''' </summary>
    Public Function getProvArtKlartext(provArt As ModulProvision.typProvisionsArt) As String

        getProvArtKlartext = "unbekannt"

        Try

            Select Case provArt

                Case ModulProvision.typProvisionsArt.AP
                    getProvArtKlartext = "AP"
                Case ModulProvision.typProvisionsArt.BP
                    getProvArtKlartext = "Folge" 'BP-Begriff nicht in Website
                Case ModulProvision.typProvisionsArt.Einmalprovision
                    getProvArtKlartext = "Einmalprovision"
                Case ModulProvision.typProvisionsArt.HinweisAllgemein
                    getProvArtKlartext = "Hinweis (allgemein)"
                Case ModulProvision.typProvisionsArt.HinweisAP
                    getProvArtKlartext = "Hinweis (AP)"
                Case ModulProvision.typProvisionsArt.HinweisBP
                    getProvArtKlartext = "Hinweis (Folge)"

            End Select

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

End Module
