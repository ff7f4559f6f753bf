' Matches the records of a source application against those of a target application with the same
' application ID, and stores on each source record the target ID it corresponds to.
' automatischAbgleichen picks the object definitions through getImportObjektFilter and hands each
' one to doAbgleich. doAbgleich streams the source records that have no target ID yet and builds a
' partner selection for each from a sync key or the matching fields. It resolves that selection
' first through the mapping table (getImportZuordnung) and then through the target data
' (getZielRecord), and writes the result back with setZuordnung. All state lives in the
' system_ImportDestID, system_ImportStatus and system_ImportZuordnungStatus columns of the source
' records, which initAbgleichInfos resets, and the raise… calls on ClassImport let callers
' override fields, scope, selection and status. Option Compare Text makes every = and <> on
' strings here case-insensitive, including the field-name comparisons.
Option Compare Text

Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatenordner
Imports dalteVio.ModulExtensions
Imports dalteVio.ModulShell
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulSql
Imports dalteVio.ModulXML
Imports dalteVio.ModulFileTools
Imports dalteVio.ModulConstants
Imports dalteVio.ModulSystemTools
Imports elteTra.ModulDatenordnerServer
Imports System.Windows
Imports elteTra
Imports dalteVio

Public Module ModulImport
    ''' <summary>
    ''' The members are numbered from 1, so a default zero value matches none of them.
    ''' </summary>
    Public Enum typObjektAuswahl
        objekteAbgleichGlobal = 1
        objekteMitAbgleichFeldern = 2
        alleObjekte = 3
    End Enum
    ''' <summary>
    ''' Returns True only when both passes finish. It returns False when the applications differ,
    ''' when a definition list cannot be loaded, when any doAbgleich call fails, or when an
    ''' exception is shown through showError.
    ''' </summary>
    Public Function automatischAbgleichen(ByVal import As ClassImport, _
                                          ByVal inklSystemObjekte As Boolean, _
                                          ByVal abgleichNachID As Boolean, _
                                          ByVal fortschritt As ClassFortschritt, _
                                          Optional ByVal ausschlussObjektliste As String = "", _
                                          Optional ByVal vaterZuordnungNachtragen As Boolean = True) As Boolean
        Dim retColl As ClassDbRecordList
        Dim selektion As String
        Dim idObject As String
        Try
            Dim fromApp As ClassApplikation = import.actQuellApplikation
            Dim toApp As ClassApplikation = import.actZielApplikation

            ' Set up front so that every Exit Function and the Catch branch leave the result
            ' False.
            automatischAbgleichen = False
            ' Source and target must be the same application, because the definitions are later
            ' looked up by the same IDs on both sides.
            If fromApp.actApplIDApplikation <> toApp.actApplIDApplikation Then
                aBMsgBox("Erwarte gleiche Applikationen")
                Exit Function
            End If
            fortschritt.update(0, "Abgleich-Felder initialisieren")
            ' The target's matching fields are initialised once here, before any doAbgleich call
            ' searches the target.
            toApp.initAbgleichFelder()
            ' The same definition filter is reused by both passes below.
            selektion = getImportObjektFilter(fromApp, inklSystemObjekte, ausschlussObjektliste)
            ' First pass: definitions whose import_replstatus equals undefiniert, processed in
            ' import_order and then name order.
            retColl = fromApp.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", appendBedingung(selektion, "import_replstatus=" & CInt(typImportstatus.undefiniert), "AND"), "import_order, name", 0, False)
            If retColl Is Nothing Then Exit Function
            'stufenweise Abgleichen. Zuerst Objekte
            For Each rec As ClassDbRecord In retColl
                idObject = nzStr(rec.getValue("system_ID"))
                Dim vonDef As ClassObjektDefinition = fromApp.getObjektDefinition(idObject)
                ' Definitions the source user may not open are skipped silently and do not fail
                ' the run.
                If fromApp.getRechtÖffnen(vonDef) Then
                    ' One failing definition aborts the whole run with False, while the mappings
                    ' already written for earlier definitions stay in place.
                    If Not doAbgleich(import, vonDef, abgleichNachID, vaterZuordnungNachtragen, fortschritt) Then Exit Function
                End If
            Next
            'danach Dokumente
            retColl = fromApp.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", appendBedingung(selektion, "import_replstatus IS NULL OR import_replstatus<>" & CInt(typImportstatus.undefiniert), "AND"), "import_order, name", 0, False)
            If retColl Is Nothing Then Exit Function
            For Each rec As ClassDbRecord In retColl
                idObject = nzStr(rec.getValue("system_ID"))
                Dim vonDef As ClassObjektDefinition = fromApp.getObjektDefinition(idObject)
                If fromApp.getRechtÖffnen(vonDef) Then
                    If Not doAbgleich(import, vonDef, abgleichNachID, vaterZuordnungNachtragen, fortschritt) Then Exit Function
                End If
            Next
            ' The progress display is reset only on success; failures leave it as it was.
            fortschritt.reset()
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the stream reaches its end, or right away when there is nothing to match
    ''' on. It returns False on a progress cancel, on a stream error, when a helper fails, or on an
    ''' exception. Records for which no partner is found are left unchanged, so a later run picks
    ''' them up again.
    ''' </summary>
    Public Function doAbgleich(ByVal import As ClassImport, _
                               ByVal vonDef As ClassObjektDefinition, _
                               ByVal abgleichNachID As Boolean, _
                               ByVal vaterZuordnungNachtragen As Boolean, _
                               ByVal fortschritt As ClassFortschritt, _
                               Optional ByVal info As String = "", _
                               Optional ByVal zusatzSelektion As String = "") As Boolean
        Dim selPartnerDatensatz As String
        Dim toRecord As ClassObjektRecord = Nothing
        Dim idSyncMap As String = ""
        Dim ergImportstatus As typImportStatus
        Dim fromRecStreamer As ClassObjektRecordStreamer
        Dim fromRecord As ClassObjektRecord = Nothing
        Dim collAbgleichFelder As New Collection
        Dim countRecord As Integer = 0
        Dim strAbgleichFelder As String = ""
        Dim abgleichFelderRecord As String

        Dim zielID As String
        Dim toFilterVaterID As String
        Dim zusatzFilter As String
        Dim strFortschrittInfo As String
        Dim fromApp As ClassApplikation
        Dim toApp As ClassApplikation
        Dim countAll As Integer
        Dim fromVaterFeld As String
        ' Starts at -1 before the import object is asked for the matching scope of this
        ' definition.
        Dim bereich As typAbgleichBereich = -1
        Dim dtmStart As Date = Now
        doAbgleich = False
        Try
            fromApp = import.actQuellApplikation
            toApp = import.actZielApplikation

            If info = "" Then info = vonDef.actBezeichnung
            ' A False from update is treated as a cancel and leaves through Exit Try with the
            ' result False.
            If Not fortschritt.update(0, info & " laden ...") Then Exit Try
            'initialisieren von Bedingungen 
            'welche Objekte gehören zum Objekt
            import.raiseGetAbgleichBereich(vonDef, bereich)
            'alle Abgleich-Felder zusammentragen
            import.raiseGetUserAbgleichEigenschaften(vonDef, collAbgleichFelder)
            ' Fields supplied by the handler take precedence; the definition's own matching fields
            ' are used only when the handler added none.
            If collAbgleichFelder.Count = 0 Then
                collAbgleichFelder = vonDef.getAbgleichEigenschaften
            End If
            ' Nothing can be matched when there are no fields, the scope is always global or there
            ' is no parent field, and ID matching is off. This counts as success without touching
            ' any record.
            If collAbgleichFelder.Count = 0 And (bereich = typAbgleichBereich.immerGlobal Or vonDef.actVaterFeld = "") And Not abgleichNachID Then
                Return True 'okay -->weiter
            End If
            ' Builds the column list for the streamer, e.g. fields bound to A and B give "A, B".
            For Each eig As ClassObjektEigenschaft In collAbgleichFelder
                If strAbgleichFelder <> "" Then strAbgleichFelder &= ", "
                strAbgleichFelder &= eig.actGebundenAn
            Next
            ' The parent field is added so that its value is loaded for getDestVater. Contains
            ' looks up a Collection key, so it skips the field only if the field was added under
            ' its name as key.
            If vonDef.actVaterFeld <> "" AndAlso Not collAbgleichFelder.Contains(vonDef.actVaterFeld) Then
                If strAbgleichFelder <> "" Then strAbgleichFelder &= ", "
                strAbgleichFelder &= vonDef.actVaterFeld
            End If
            ' Records of the special contract-data root definition always load IDVertrag as well,
            ' unless the list already names it.
            If vonDef.actIDRootObjekt = ModulObjTypConst.IDObjektSpezielleVertragsdaten AndAlso Not strAbgleichFelder.ContainsCI("IDVertrag") Then
                strAbgleichFelder &= ",IDVertrag"
            End If
            ' Only records without a target ID are read, so a rerun skips every record mapped
            ' before.
            zusatzFilter = "system_ImportDestID is null"
            If zusatzSelektion <> "" Then zusatzFilter = appendBedingung(zusatzFilter, zusatzSelektion, "AND")
            ' The streamer loads only the collected columns, and count gives the total used for
            ' the progress bar.
            fromRecStreamer = New ClassObjektRecordStreamer(fromApp, vonDef, zusatzFilter, strAbgleichFelder, 1000)
            countAll = fromRecStreamer.count
            fortschritt.setCount(countAll)
            'lesen der Ausgangsdaten
            Do
                ' ergEof ends the loop normally and ergDatensatz leaves with False. Any other
                ' result means fromRecord now holds the next record.
                Select Case fromRecStreamer.nextRecord(fromRecord)
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do 'weiter
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        Exit Try
                    Case Else
                        countRecord += 1
                        ' The progress text reads like "info: 3/120", and a cancel returns False.
                        If Not fortschritt.update(countRecord, info & ": " & countRecord & "/" & countAll) Then Exit Try
                        'filterID des Vaters ermitteln
                        fromVaterFeld = ""
                        ' The handler may name a different parent field for this record; otherwise
                        ' the definition's parent field is used.
                        import.raiseGetUserVaterfeld(fromRecord, fromVaterFeld)
                        If fromVaterFeld = "" Then fromVaterFeld = vonDef.actVaterFeld
                        If fromVaterFeld = "" Then
                            toFilterVaterID = ""
                        Else
                            ' The target ID already recorded for the source parent, which stays
                            ' empty while the parent is unmapped.
                            toFilterVaterID = getDestVater(fromApp, vonDef, NzStr(fromRecord.getValue(fromVaterFeld)), fromVaterFeld)
                        End If
                        'Bestimmen der Selektionen
                        selPartnerDatensatz = ""
                        abgleichFelderRecord = ""
                        ' The handler may supply both the partner selection and an alternative
                        ' mapping string; when it leaves the selection empty, the selection is
                        ' built below.
                        import.raiseGetUserAbgleichSelektion(fromRecord, collAbgleichFelder, selPartnerDatensatz, abgleichFelderRecord)
                        If selPartnerDatensatz = "" Then
                            If vonDef.actSyncField <> "" Then
                                ' With a sync field, all matching field values joined by ';' are
                                ' compared as text against that single target field.
                                selPartnerDatensatz = getFeldSelektion(vonDef.actSyncField, dbFeldTyp.typText, getSyncKeyClient(fromRecord, collAbgleichFelder), _
                                                False)
                            Else
                                selPartnerDatensatz = getSelektionAbgleichFelder(fromRecord, collAbgleichFelder)
                            End If
                        End If
                        '2.Zieldaten laden
                        zielID = ""
                        ergImportstatus = typImportstatus.undefiniert
                        ' Without a selection and without ID matching there is nothing to search,
                        ' so zielID stays empty and the record is left as it is.
                        If selPartnerDatensatz <> "" OrElse abgleichNachID Then
                            If selPartnerDatensatz <> "" Then
                                ' The mapping table is consulted first; a hit there skips the
                                ' target query entirely.
                                If Not getImportZuordnung(toApp, vonDef, selPartnerDatensatz, abgleichFelderRecord, zielID, ergImportstatus) Then Exit Function
                            End If
                            '3.anlegen oder Abgleich mit Partner
                            If zielID = "" Then
                                ' The parent restriction applies only when the scope is not always
                                ' global, a parent field exists, and a selection was built.
                                If bereich <> typAbgleichBereich.immerGlobal And fromVaterFeld <> "" And selPartnerDatensatz <> "" Then
                                    Select Case bereich
                                        ' nurVater restricts the search to the target parent when
                                        ' one is known; otherwise the search stays unrestricted.
                                        Case typAbgleichBereich.nurVater
                                            If toFilterVaterID <> "" Then selPartnerDatensatz = appendBedingung(selPartnerDatensatz, _
                                                                                           getFeldSelektion(fromVaterFeld, dbFeldTyp.typText, toFilterVaterID, False), "AND")
                                        ' nurVaterUndObjekt skips a record whose parent has no
                                        ' known target, unless ID matching can still find it.
                                        Case typAbgleichBereich.nurVaterUndObjekt
                                            If toFilterVaterID <> "" Then
                                                selPartnerDatensatz = appendBedingung(selPartnerDatensatz, _
                                                                                           getFeldSelektion(fromVaterFeld, dbFeldTyp.typText, toFilterVaterID, False), "AND")
                                            ElseIf Not abgleichNachID Then
                                                Continue Do
                                            End If
                                        ' vaterOderGlobal additionally restricts the search to
                                        ' target records of this definition through
                                        ' system_idObject.
                                        Case typAbgleichBereich.vaterOderGlobal
                                            If toFilterVaterID <> "" Then
                                                selPartnerDatensatz = appendBedingung(selPartnerDatensatz, _
                                                                                    getFeldSelektion(fromVaterFeld, dbFeldTyp.typText, toFilterVaterID, False), "AND")
                                                selPartnerDatensatz = appendBedingung(selPartnerDatensatz, getFeldSelektion("system_idObject", dbFeldTyp.typText, vonDef.actIDObjekt, False), "AND")
                                            ElseIf Not abgleichNachID Then
                                                Continue Do
                                            End If
                                    End Select
                                    ' This applies only when the handler chose a parent field
                                    ' other than the definition's own; the comparison ignores
                                    ' case.
                                    If fromVaterFeld <> vonDef.actVaterFeld And toFilterVaterID <> "" Then
                                        'bei wechsel der Gruppe syncID mit berücksichtigen.
                                        selPartnerDatensatz = appendBedingung(selPartnerDatensatz, getFeldSelektion(vonDef.actVaterFeld, dbFeldTyp.typText, Nothing, False), "AND")
                                    End If
                                End If
                                If selPartnerDatensatz <> "" OrElse abgleichNachID Then
                                    If abgleichNachID Then
                                        ' ID matching ORs in the source instance ID with its
                                        ' quotes doubled, e.g. ab'c becomes 'ab''c'.
                                        selPartnerDatensatz = appendBedingung(selPartnerDatensatz, "system_ID='" & Replace(fromRecord.actIDInstanz, "'", "''") & "'", "OR")
                                    End If
                                    ' The variable is reused here as the column list for loading
                                    ' the target record, not as progress text.
                                    strFortschrittInfo = "system_ID, system_idObject"
                                    If vonDef.actVaterFeld <> "" Then strFortschrittInfo &= ", " & vonDef.actVaterFeld
                                    If vonDef.actVaterFeld <> fromVaterFeld Then strFortschrittInfo &= ", " & fromVaterFeld
                                    ergImportstatus = typImportstatus.undefiniert
                                    toRecord = Nothing
                                    If Not getZielRecord(toApp, vonDef, strFortschrittInfo, selPartnerDatensatz, toRecord, ergImportstatus, zielID) Then Exit Function
                                    ' A target was found, but the source parent had no known
                                    ' target, so the parent mapping is learned from the matched
                                    ' target record.
                                    If Not toRecord Is Nothing AndAlso vonDef.actVaterFeld <> "" AndAlso toFilterVaterID = "" Then
                                        ' The mapping is learned only when enabled and when the
                                        ' target's parent record exists in the target application.
                                        If vaterZuordnungNachtragen AndAlso checkVaterVorhanden(toRecord) Then
                                            idSyncMap = NzStr(fromRecord.getValue(vonDef.actVaterFeld))           'idSynMap = VaterID quellen
                                            toFilterVaterID = NzStr(toRecord.getValue(vonDef.actVaterFeld))       'filterID = VaterID ziel
                                            ' Writes source parent → target parent as an indirect
                                            ' mapping, so getDestVater finds it for later records
                                            ' of the same parent.
                                            If Not setVaterZuordnung(import, vonDef, fromApp, idSyncMap, toFilterVaterID) Then Exit Function
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        '4.Quelldatensatz Updaten
                        If zielID <> "" Then
                            ' A status coming from the mapping table or from getZielRecord is
                            ' kept; only an undefined status is asked from the handler.
                            If ergImportstatus = typImportstatus.undefiniert Then
                                import.raiseGetImportStatus(vonDef, zielID, ergImportstatus)
                            End If
                            ' Writing the target ID also excludes this record from the stream
                            ' filter on later runs.
                            If Not setZuordnung(fromRecord, Now, zielID, ergImportstatus, typImportZuordnungsStatus.direkt) Then Exit Function
                        End If
                End Select
            Loop
            fortschritt.reset()
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Vatere Zuordnung auf existenz prüfen
    ''' </summary>
    ''' <param name="record">Datensatz</param>
    ''' <returns>Vater ok</returns>
    Private Function checkVaterVorhanden(ByVal record As ClassObjektRecord) As Boolean
        Dim eigVater As ClassObjektEigenschaft
        Dim vaterDef As ClassObjektDefinition
        Dim IDVater As String
        Try
            checkVaterVorhanden = False
            ' Each missing step returns False: no parent field, no matching property, no parent
            ' definition, an empty parent ID, or no such record in the record's own application.
            If record.actDefinition.actVaterFeld = "" Then Exit Function
            eigVater = record.actDefinition.findEigenschaft(record.actDefinition.actVaterFeld, True)
            If eigVater Is Nothing Then Exit Function
            ' The parent definition is resolved from the record's data, so it may differ from
            ' record to record.
            vaterDef = eigVater.getUnterObjektDefinition(record.actRecord.actRecord)
            If vaterDef Is Nothing Then Exit Function
            IDVater = NzStr(record.getValue(eigVater))
            If IDVater = "" Then Exit Function
            ' The parent ID is quoted with its single quotes doubled before it goes into the
            ' existence check.
            If Not record.actApplikation.datenVorhanden(vaterDef, "system_ID='" & Replace(IDVater, "'", "''") & "'") Then Exit Function
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Mapping für Syncronisations Daten erzeugen
    ''' </summary>
    ''' <param name="record">Datensatz</param>
    ''' <param name="abgleichEigenschaften">Eigenschaft zum abgleich</param>
    Public Function getSyncKeyClient(ByVal record As ClassObjektRecord, ByVal abgleichEigenschaften As Collection) As String
        Dim eig As ClassObjektEigenschaft
        Dim abgleichFelder As String
        Dim wert As String
        Try
            getSyncKeyClient = ""
            abgleichFelder = ""
            ' Adds one segment per matching field in collection order, each converted to its
            ' database form. A field missing from the record gives an empty segment, which keeps
            ' the positions: values x, missing and 5 give "x;;5".
            For Each eig In abgleichEigenschaften
                If record.feldVorhanden(eig.actGebundenAn) Then
                    wert = NzStr(userToDbWert(eig, record.getValue(eig.actGebundenAn)))
                Else
                    wert = ""
                End If
                If abgleichFelder <> "" Then abgleichFelder &= ";"
                abgleichFelder &= wert
            Next
            ' An empty collection gives ""; after an exception the result stays the "" set at the
            ' start.
            getSyncKeyClient = abgleichFelder
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' sucht Zieldatensatz in db, gibt auch status mit zurück
    ''' </summary>
    Private Function getZielRecord(ByVal nachApplikation As ClassApplikation, _
                                   ByVal def As ClassObjektDefinition, _
                                   ByVal felderAbgleichDatensatz As String, _
                                   ByVal abgleichSelektion As String, _
                                   ByRef nachRecord As ClassObjektRecord, _
                                   ByRef importStatus As typImportStatus, _
                                   ByRef importDestID As String) As Boolean
        Dim suchstringOriginal As String = ""
        Try
            getZielRecord = False
            ' The outputs are reset first, so a failed lookup never leaves values from an earlier
            ' record behind.
            importStatus = typImportStatus.undefiniert
            importDestID = ""
            ' Searches the target for an active record that matches the selection; the last
            ' argument receives a string that may stand in for a found record.
            If Not nachApplikation.loadRecordSel(nachRecord, _
                                                  def, _
                                                  felderAbgleichDatensatz, _
                                                  abgleichSelektion, , False, deleteAuswahl.nurAktive, True, suchstringOriginal) Then Exit Function
            ' The main group definition is tried only when the first search found no record and
            ' returned no string.
            If nachRecord Is Nothing And suchstringOriginal = "" Then
                If Not nachApplikation.loadRecordSel(nachRecord, _
                                            def.actHauptGruppe, _
                                             felderAbgleichDatensatz, _
                                            abgleichSelektion, _
                                            , False, deleteAuswahl.nurAktive, True, suchstringOriginal) Then Exit Function
            End If
            If nachRecord Is Nothing Then
                ' When no record was found but a string came back, that string becomes the target
                ' ID with status keineAktion.
                If suchstringOriginal <> "" Then
                    importStatus = typImportStatus.keineAktion
                    importDestID = suchstringOriginal
                End If
            Else
                ' A found record supplies its system_ID, and the status stays undefiniert so that
                ' the caller asks the handler.
                importDestID = NzStr(nachRecord.getValue("system_ID"))
            End If
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' legt bei init mit status erfasst an und setzt alle gleich
    ''' wenn nicht vorhanden 
    ''' </summary>
    Public Function initAbgleichInfos(ByVal applikation As ClassApplikation, _
                                      ByVal inklSystemObjekte As Boolean, _
                                      ByVal fortschritt As ClassFortschritt, _
                                      Optional ByVal ausschlussObjektliste As String = "", _
                                      Optional ByVal nurObjekte As String = "", _
                                      Optional ByVal ohneMeldung As Boolean = False) As Boolean
        Dim selObject As String
        Dim fromRecord As ClassObjektRecord
        Dim retColl As ClassObjektRecordset
        Dim idObject As String
        Dim vonDef As ClassObjektDefinition
        Dim strFortschrittInfo As String
        Dim abgleichInfoDef As ClassObjektDefinition
        Dim countRecord As Integer = 0
        Dim anzahl As Integer
        Dim idSync As String
        initAbgleichInfos = False
        Try
            ' Asks for confirmation unless ohneMeldung is set; answering No returns True without
            ' any change.
            If Not ohneMeldung Then
                If aBMsgBoxX("Sollen die Abgleich-Informationen neu initialisiert werden?", MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then Return True
            End If
            ' idSync is only the column list used when loading the records.
            idSync = "system_ID"
            abgleichInfoDef = applikation.getObjektDefinition(ModulObjTypConst.IDObjektObjekte)
            If abgleichInfoDef Is Nothing Then Exit Function
            ' When ausschlussObjektliste is given, getImportObjektFilter ignores nurObjekte, so
            ' the two cannot narrow together.
            selObject = getImportObjektFilter(applikation, inklSystemObjekte, ausschlussObjektliste, , nurObjekte)
            retColl = applikation.loadRecords(abgleichInfoDef, "system_ID", selObject, "import_order, name")
            If retColl Is Nothing Then Exit Function
            For Each columnRecord As ClassObjektRecord In retColl
                idObject = NzStr(columnRecord.getValue("system_ID"))
                vonDef = applikation.getObjektDefinition(idObject)
                If vonDef Is Nothing Then Exit Function
                fortschritt.update(0, vonDef.actBezeichnung & " laden ...")
                countRecord = 0
                'Laden der Ausgangsdaten
                selObject = "(NOT system_ImportDestID IS NULL OR system_ImportStatus IS NULL OR system_ImportStatus<>" & CInt(typImportStatus.keineAktion) & ")"
                retColl = applikation.loadRecords(vonDef, idSync, selObject)
                If retColl Is Nothing Then Exit Function
                strFortschrittInfo = "Abgleich-Info's für '" & vonDef.actBezeichnung & "' initialisieren: "
                anzahl = retColl.Count
                fortschritt.setCount(anzahl)
                For Each fromRecord In retColl
                    countRecord += 1
                    fortschritt.update(countRecord, strFortschrittInfo & countRecord & "/" & anzahl)
                    ' Reset: an empty target ID, status keineAktion and mapping state undefiniert,
                    ' which makes doAbgleich's stream pick the record up again.
                    If Not setZuordnung(fromRecord, Now, "", typImportStatus.keineAktion, typImportZuordnungsStatus.undefiniert) Then Exit Function
                Next
            Next
            ' Second pass over the excluded definitions only: the exclusion list is passed as
            ' nurObjekte, so the filter selects exactly those definitions.
            If ausschlussObjektliste <> "" Then
                selObject = getImportObjektFilter(applikation, inklSystemObjekte, , , ausschlussObjektliste)
                retColl = applikation.loadRecords(abgleichInfoDef, "system_ID", selObject, "import_order, name")
                If retColl Is Nothing Then Exit Function
                For Each columnRecord As ClassObjektRecord In retColl
                    idObject = NzStr(columnRecord.getValue("system_ID"))
                    vonDef = applikation.getObjektDefinition(idObject)
                    If vonDef Is Nothing Then Exit Function
                    fortschritt.update(0, vonDef.actBezeichnung & " laden ...")
                    countRecord = 0
                    'Laden der Ausgangsdaten
                    selObject = "(system_ImportStatus IS NULL OR system_ImportStatus<>" & CInt(typImportStatus.keineAktion) & ")"
                    retColl = applikation.loadRecords(vonDef, idSync, selObject)
                    If retColl Is Nothing Then Exit Function
                    strFortschrittInfo = "Abgleich-Info's für '" & vonDef.actBezeichnung & "' initialisieren: "
                    anzahl = retColl.Count
                    fortschritt.setCount(anzahl)
                    For Each fromRecord In retColl
                        countRecord += 1
                        fortschritt.update(countRecord, strFortschrittInfo & countRecord & "/" & anzahl)
                        ' Records of excluded definitions are mapped directly to their own
                        ' instance ID, so doAbgleich later skips them.
                        If Not setZuordnung(fromRecord, Now, fromRecord.actIDInstanz, typImportStatus.keineAktion, typImportZuordnungsStatus.direkt) Then Exit Function
                    Next
                Next

            End If
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' sucht suchstring in db, gibt auch status mit zurück
    ''' local Suchstringmapping liegt hauptgruppe 
    ''' </summary>
    ''' <param name="applikation">Mapping auf Hautpgruppe</param>
    ''' <param name="suchString">Value</param>
    ''' <param name="selImportZuordnungAlt">Alternativer Wert</param>
    ''' <param name="importDestID">Zielwert</param>
    ''' <param name="importStatus">Zuordnungsstatus</param>
    ''' <returns>erledigt</returns>
    ''' <remarks>wird durch mapping so global und kann für mehre objekte gelten</remarks>
    Private Function getImportZuordnung(ByVal applikation As ClassApplikation, _
                                         ByVal def As ClassObjektDefinition, _
                                         ByVal suchString As String, _
                                         ByVal selImportZuordnungAlt As String, _
                                         ByRef importDestID As String, _
                                         ByRef importStatus As typImportStatus) As Boolean
        Dim record As ClassObjektRecord = Nothing
        Dim sel As String
        getImportZuordnung = False
        Try
            ' The mapping definition is found by a fixed ID; when the application lacks it, the
            ' function returns False and the calling doAbgleich fails.
            Dim importStringMapDef As ClassObjektDefinition = applikation.getObjektDefinition("40887900-1a7c-4cc3-a1c2-4191a469ac10")
            If importStringMapDef Is Nothing Then Exit Function
            importDestID = ""
            importStatus = typImportStatus.undefiniert
            ' Mappings are scoped by main group, so one entry serves every definition that shares
            ' that main group.
            Dim selGruppe As String = "IDMainGroup='" & Replace(def.actIDHauptGruppe, "'", "''") & "'"
            sel = appendBedingung(selGruppe, getFeldSelektion("compareString", dbFeldTyp.typText, suchString, True), "AND")
            If Not applikation.loadRecordSel(record, importStringMapDef, "IDDestination, importStatus", sel) Then Exit Function
            ' A hit on the primary string supplies both the target ID and the stored status.
            If Not record Is Nothing Then
                'suchString wurde gefunden
                importStatus = CType(record.getValue("importStatus"), typImportStatus)
                importDestID = NzStr(record.getValue("IDDestination"))
            ElseIf selImportZuordnungAlt <> "" Then
                'zweiter Suchstring angegeben
                sel = appendBedingung(selGruppe, getFeldSelektion("compareString", dbFeldTyp.typText, selImportZuordnungAlt, True), "AND")
                ' The alternative string is tried only when the primary string found nothing.
                If Not applikation.loadRecordSel(record, importStringMapDef, "IDDestination, importStatus", sel) Then Exit Function
                If Not record Is Nothing Then
                    importStatus = CType(record.getValue("importStatus"), typImportStatus)
                    importDestID = NzStr(record.getValue("IDDestination"))
                    ' The hit is rewritten to the primary string, so the next lookup succeeds on
                    ' the first query.
                    record.setValue("compareString", suchString, True)
                    record.update()
                End If
            End If
            ' A mapped target that no longer exists in the main group is discarded and the result
            ' becomes empty and undefiniert, while the call still returns True.
            If importDestID <> "" AndAlso Not applikation.datenVorhanden(def.actHauptGruppe, "system_ID='" & Replace(importDestID, "'", "''") & "'") Then
                importStatus = typImportStatus.undefiniert
                importDestID = ""
            End If
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' setzt vaterZuordnung auf neue Vater
    ''' </summary>
    ''' <param name="def">Zieldefinition</param>
    ''' <param name="applikation">Applikation</param>
    ''' <param name="IDSourceVater">ID des Urpsrünglcihen Vaters</param>
    ''' <param name="IDDestVater">Ziel des Vaters dieser Relation</param>
    ''' <returns>erledigt</returns>
    ''' <remarks>Aufgerufen vom Quell Record</remarks>
    Public Function setVaterZuordnung(ByVal import As ClassImport, _
                                       ByVal def As ClassObjektDefinition, _
                                       ByVal applikation As ClassApplikation, _
                                       ByVal IDSourceVater As String, _
                                       ByVal IDDestVater As String) As Boolean
        Dim defVater As ClassObjektDefinition
        Dim record As ClassObjektRecord = Nothing
        Dim neueStatus As typImportStatus
        setVaterZuordnung = False
        Try
            ' An empty ID on either side means there is nothing to map, which counts as success.
            If IDSourceVater = "" Or IDDestVater = "" Then
                Return True
            End If
            ' The parent definition comes from def's parent property, resolved without record
            ' data.
            defVater = def.findEigenschaft(def.actVaterFeld, True).getUnterObjektDefinition(Nothing)
            ' The status for the parent mapping is asked from the handler using the target parent
            ' ID.
            import.raiseGetImportStatus(defVater, IDDestVater, neueStatus)
            ' Loads the active source parent by system_ID; if it is missing, the function returns
            ' True without any change.
            If Not applikation.loadRecord(record, defVater, "system_ID", IDSourceVater, False, deleteAuswahl.nurAktive) Then Exit Function
            If Not record Is Nothing Then
                ' Marked indirekt because the mapping was derived from a child's match rather than
                ' found directly.
                If Not setZuordnung(record, Now, IDDestVater, neueStatus, typImportZuordnungsStatus.indirekt) Then Exit Function
            End If
            Return True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' updated record und setzt system_ImportDestID auf 
    ''' </summary>
    ''' <param name="record">zu ändernder Datensatz</param>
    ''' <param name="änderungsDatum">Änderungsdatum</param>
    ''' <param name="importZielID">Ziel ID</param>
    ''' <param name="importStatus">Status</param>
    ''' <returns>erledigt</returns>
    Public Function setZuordnung(ByVal record As ClassObjektRecord, _
                                 ByVal änderungsDatum As Date, _
                                 ByVal importZielID As String, _
                                 ByVal importStatus As typImportStatus, _
                                 ByVal importZuordnungsStatus As Nullable(Of typImportZuordnungsStatus)) As Boolean
        setZuordnung = False
        Try
            record.setValue("system_last_change_at", änderungsDatum, False)
            record.setValue("system_ImportDestID", importZielID, False)
            record.setValue("system_ImportStatus", importStatus, False)
            ' A Nullable without a value leaves the mapping-state column unchanged.
            If importZuordnungsStatus.HasValue Then record.setValue("system_ImportZuordnungStatus", importZuordnungsStatus.Value, False)
            ' The result of update becomes the function's result, so a failed write propagates to
            ' the caller.
            Return record.update()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' gibt im Vorgängersystem zugeordneten Vater zurück
    ''' </summary>
    ''' <param name="def">Def des zu ladenden Objektes</param>
    ''' <param name="applikation">Applikation die importdaten geladen hat</param>
    ''' <param name="IDSourceVater">Vater ID des zu ladenden Datenstzes</param>
    ''' <param name="vaterFeld">VaterField von def</param>
    ''' <returns>Ziel ID des Vaters</returns>
    Public Function getDestVater(ByVal applikation As ClassApplikation, _
                                 ByVal def As ClassObjektDefinition, _
                                 ByVal IDSourceVater As String, _
                                 ByVal vaterFeld As String) As String
        getDestVater = ""
        Try
            ' An empty parent ID or field name gives "" without any lookup.
            If IDSourceVater = "" Or vaterFeld = "" Then
                Return ""
            End If
            'id Vater bestimmen und laden
            Dim eig As ClassObjektEigenschaft = def.findEigenschaft(vaterFeld, True)
            If eig Is Nothing Then Return ""
            ' Yields the target ID already stored on the source parent record, which is empty
            ' while that parent is unmapped.
            Return getObjektZuordnung(applikation, eig.getUnterObjektDefinition(Nothing), IDSourceVater)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' gibt die im Vorgängersystem zugeordnete Ziel ID zurück
    ''' </summary>
    ''' <param name="applikation">Applikation die importdaten geladen hat</param>
    ''' <param name="def">Def des Objektes</param>
    ''' <param name="ID">ID des Datensatzes</param>
    ''' <returns>Ziel ID</returns>
    Public Function getObjektZuordnung(ByVal applikation As ClassApplikation, _
                                       ByVal def As ClassObjektDefinition, _
                                       ByVal ID As String) As String
        Dim colValues As Object = Nothing
        getObjektZuordnung = ""
        Try
            If def Is Nothing Then Return ""
            ' Reads system_ImportDestID of the record with this ID; when the lookup fails, the
            ' result is "".
            If Not applikation.dlookup(def, "system_ImportDestID", ID, colValues, Nothing) Then Return ""
            Return NzStr(colValues)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Liefert den anzuzeigen Standard filter
    ''' </summary>
    ''' <returns>Standardauswahl</returns>
    Public Function getImportObjektFilter(ByVal applikation As ClassApplikation, _
                                          ByVal inklSystemObjekte As Boolean, _
                                          Optional ByVal ausschlussObjektliste As String = "", _
                                          Optional ByVal nurHauptgruppenSelektieren As Boolean = False, _
                                          Optional ByVal nurObjekte As String = "") As String
        ' The initial value "1=0" matches no row, so after an exception callers get an empty
        ' selection instead of all definitions.
        getImportObjektFilter = "1=0"
        Try
            Dim selObjekte As String
            Dim selArt As String
            Dim appList As String
            ' Base filter: definitions that are not deleted and not internal, plus the version
            ' condition.
            Dim selFilter As String = "system_delete_at IS NULL AND internal_object=0 AND " & getVersionsSelektion()
            ' Selects either main groups only (the main group ID equals the own ID) or only
            ' definitions that are not groups.
            If nurHauptgruppenSelektieren Then
                selFilter = appendBedingung(selFilter, "IDMain_Group=system_ID", "AND")
            Else
                selFilter = appendBedingung(selFilter, "is_group=0", "AND")
            End If
            appList = applikation.actApplListe
            ' With system objects, '4' is appended to the application list, and only definitions
            ' with import_order>=0 count, e.g. "'7'" gives "IDApplication IN ('7', '4') AND
            ' import_order>=0".
            If inklSystemObjekte Then
                If appList <> "" Then appList &= ", "
                appList &= "'4'"
            End If
            selObjekte = "IDApplication IN (" & appList & ")"
            If inklSystemObjekte Then
                selObjekte &= " AND import_order>=0"
            End If
            selFilter = appendBedingung(selFilter, selObjekte, "AND")
            ' The exclusion list wins over nurObjekte. Both lists are inserted verbatim, so they
            ' must be quoted and comma-separated.
            If ausschlussObjektliste <> "" Then
                selArt = "NOT system_ID IN (" & ausschlussObjektliste & ")"
                selFilter = appendBedingung(selFilter, selArt, "AND")
            ElseIf nurObjekte <> "" Then
                selArt = "system_ID IN (" & nurObjekte & ")"
                selFilter = appendBedingung(selFilter, selArt, "AND")
            End If
            getImportObjektFilter = selFilter
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a fixed list of quoted IDs in the comma-separated form that getImportObjektFilter
    ''' inserts into IN (…).
    ''' </summary>
    Public Function getStandardAusschlussObjekte() As String
        getStandardAusschlussObjekte = ""
        Try
            getStandardAusschlussObjekte = "'984577711','104','673634654','103'"
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

End Module
