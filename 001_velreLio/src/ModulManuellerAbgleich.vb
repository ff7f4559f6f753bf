' Supports manually matching imported records to existing target records. getListenSelektion
' builds the SQL filter for listing import records by assignment state. änderungenÜbernehmen
' compares the stored destination ID and status with the user's choice, may ask before saving,
' writes the assignment and then calls manuelleZuordnungSpeichern. That call stores the decision
' under the main group ID and a compare string from getAbgleichString, which lets import event
' handlers supply properties and selection text before falling back to getSelektionAbgleichFelder.
' Option Compare Text makes the = and <> string comparisons here case-insensitive, including the
' destination ID comparison, and every method reports exceptions through showError and returns its
' default value.
Option Compare Text

Imports System.Data.OleDb
Imports System.Windows
Imports dalteVio
Imports elteTra
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSql
Imports ActiproSoftware.Windows.Controls.DataGrid
Imports elteTra.ModulDatentypenSystem
Imports dalteVio.ModulSystem
Imports dalteVio.ModulObjektRecordset
Imports dalteVio.ModulSelektionEx
Imports elteTra.ModulMeldung

Public Module ModulManuellerAbgleich
    Public Const IDAuswahllisteImportStatus As String = "0617417c-5c8a-4111-b981-7f9409e690ca"
    Public Const IDAuswahllisteZuordnungStatus As String = "ab6eba47-0066-4f61-9a70-2f49cfce6ec5"

    ''' <summary>
    ''' Filter modes for getListenSelektion; the members after alle take the implicit values 1, 2
    ''' and 3.
    ''' </summary>
    Public Enum typDatensatzAnzeige
        undefiniert = -1
        alle = 0
        nurDatensätzeOhneZuordnung
        nurDatensätzeIndirekteZuordnung
        nurZugeordneteDatensätze
    End Enum

    ''' <summary>
    ''' Holds one selection criterion: the bound field name, a from/to range and the selection kind
    ''' from ClassBedingung.
    ''' </summary>
    Public Class ClassSelKriterium
        Public actBoundOn As String
        Public actVon As Object
        Public actBis As Object
        Public actSelArt As ClassBedingung.selektionsArt

        Public Sub New(ByVal boundOn As String, ByVal von As Object, ByVal bis As Object, ByVal art As ClassBedingung.selektionsArt)
            Try
                actBoundOn = boundOn
                actVon = von
                actBis = bis
                actSelArt = art
            Catch ex As Exception
                showError(ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Returns a WHERE fragment without the keyword; it stays empty for alle and also when an
    ''' exception is reported.
    ''' </summary>
    Public Function getListenSelektion(def As ClassObjektDefinition, datensatzAnzeige As typDatensatzAnzeige) As String
        Dim sel As String = "", selRelVater As String = "", myDefRelVater As ClassObjektDefinition, myTableVater As String

        getListenSelektion = ""
        Try
            ' The parent restriction is built only for filtered modes, because with alle the
            ' result is empty and selRelVater would be ignored.
            If def.actVaterFeld <> "" And datensatzAnzeige <> typDatensatzAnzeige.alle Then
                'Hauptgruppen-Eigenschaft der übergeordneten Relation ermitteln
                myDefRelVater = def.findEigenschaft(def.actVaterFeld, True).getUnterObjektDefinition(Nothing)
                If Not def.actIDRootObjekt = myDefRelVater.actIDRootObjekt Then
                    myTableVater = myDefRelVater.actTableName

                    ' Restricts rows to those whose parent field is empty, whose parent row is
                    ' missing or deleted, or whose undeleted parent row already has both a
                    ' destination ID and an import status.
                    If Not myDefRelVater.actIDRootObjekt = def.actIDRootObjekt Then
                        'nur, falls die übergeordnete Relation nicht selber importiert wird, wird die Selektion eingeschränkt
                        selRelVater = "(" & def.actVaterFeld & " IS NULL OR " & _
                                      "(SELECT COUNT(system_ID) FROM " & myTableVater & " WHERE " & myTableVater & ".system_delete_at IS NULL AND " & myTableVater & ".system_ID=" & def.actTableName & "." & def.actVaterFeld & ")=0 OR " & _
                                      "(SELECT COUNT(system_ID) FROM " & myTableVater & " WHERE " & myTableVater & ".system_delete_at IS NULL AND " & myTableVater & ".system_ID=" & def.actTableName & "." & def.actVaterFeld & " AND " & _
                                      "NOT " & myTableVater & ".system_ImportDestID IS NULL AND NOT " & myTableVater & ".system_ImportStatus IS NULL)>0)"
                    End If
                End If
            End If

            Select Case datensatzAnzeige
                Case typDatensatzAnzeige.alle
                    sel = ""
                Case typDatensatzAnzeige.nurDatensätzeOhneZuordnung
                    sel = "system_ImportDestID IS NULL OR system_ImportStatus IS NULL"
                    ' Every filtered mode appends the parent restriction with AND, so a child
                    ' appears only under the parent conditions built above.
                    sel = appendBedingung(sel, selRelVater, "AND")
                Case typDatensatzAnzeige.nurDatensätzeIndirekteZuordnung
                    ' The indirect assignment status is compared as its integer value, because the
                    ' column holds the enum number.
                    sel = "NOT system_ImportDestID IS NULL AND system_ImportZuordnungStatus=" & CInt(typImportZuordnungsStatus.indirekt)
                    sel = appendBedingung(sel, selRelVater, "AND")
                Case typDatensatzAnzeige.nurZugeordneteDatensätze
                    sel = "NOT system_ImportDestID IS NULL"
                    sel = appendBedingung(sel, selRelVater, "AND")
            End Select

            getListenSelektion = sel
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when nothing changed or the user declined saving, False on cancel or error, and
    ''' otherwise the result of setZuordnung.
    ''' </summary>
    Public Function änderungenÜbernehmen(tempApplikation As ClassApplikation, import As ClassImport, tempRecord As ClassObjektRecord, record As ClassObjektRecord, importStatus As typImportStatus, mitAbfrage As Boolean, ByRef meldung As Boolean) As Boolean
        'record: Datensatz in der Recordset-Liste
        Dim myImportStatus As typImportStatus, myIDInstanz As String, myIDoriginal As String

        änderungenÜbernehmen = False
        Try
            ' Reset first so the caller can tell afterwards whether the confirmation box was
            ' shown.
            meldung = False
            Select Case importStatus
                ' undefiniert removes the assignment, so the target ID becomes empty regardless
                ' of the selected record.
                Case typImportStatus.undefiniert
                    myIDInstanz = ""
                Case Else
                    myIDInstanz = record.actIDInstanz
            End Select

            ' nzStr lets an unassigned record compare against the empty target ID used for
            ' undefiniert.
            myIDoriginal = nzStr(tempRecord.getValue("system_ImportDestID"))
            myImportStatus = CType(tempRecord.getValue("system_ImportStatus"), typImportStatus)

            ' Example: stored destination A with status unchanged and record B chosen differ in
            ' the ID, so the change is saved.
            If myIDoriginal <> myIDInstanz Or myImportStatus <> importStatus Then
                If mitAbfrage Then
                    meldung = True
                    ' Yes falls through to saving, No counts as handled without writing, and
                    ' Cancel or closing the box returns False so the caller can keep the current
                    ' state.
                    Select Case aBMsgBoxX("Änderungen speichern?", MessageBoxButton.YesNoCancel, MessageBoxResult.Yes)
                        Case MessageBoxResult.Yes
                        Case MessageBoxResult.No
                            Return True
                        Case Else
                            Return False
                    End Select
                End If

                änderungenÜbernehmen = setZuordnung(tempRecord, Now, myIDInstanz, importStatus, typImportZuordnungsStatus.direkt)
                'Manuelle Zuordnung merken!
                manuelleZuordnungSpeichern(import, tempRecord)
            Else
                ' No difference means nothing is written and no manual decision is stored.
                Return True
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Persists a manual decision in the target application, keyed by the main group ID and the
    ''' compare string of tempRecord.
    ''' </summary>
    Private Sub manuelleZuordnungSpeichern(import As ClassImport, tempRecord As ClassObjektRecord)

        Dim myDefManuZuordnung As ClassObjektDefinition, myRec As ClassObjektRecord = Nothing
        Dim myDefAbgleichObjekt As ClassObjektDefinition, myAbgleichString As String, myImportStatus As typImportStatus, myIDimport As String, mySel As String
        Try
            ' Without this definition in the target application no decision can be stored, so the
            ' method returns silently.
            myDefManuZuordnung = import.actZielApplikation.getObjektDefinition("40887900-1a7c-4cc3-a1c2-4191a469ac10")
            If myDefManuZuordnung Is Nothing Then
                Exit Sub
            End If
            myDefAbgleichObjekt = tempRecord.actDefinition.actHauptGruppe
            If myDefAbgleichObjekt Is Nothing Then
                Exit Sub
            End If
            myAbgleichString = getAbgleichString(import, tempRecord)
            ' An empty compare string includes the case where a mandatory match field is empty, so
            ' such records leave no stored decision.
            If myAbgleichString = "" Then
                Exit Sub
            End If

            ' Runs after setZuordnung in änderungenÜbernehmen, so these are the values tempRecord
            ' holds at that point.
            myImportStatus = CType(tempRecord.getValue("system_ImportStatus"), typImportStatus)
            myIDimport = nzStr(tempRecord.getValue("system_ImportDestID"))


            mySel = "IDMainGroup='" & myDefAbgleichObjekt.actIDObjekt & "' AND " & _
                        getFeldSelektion("compareString", dbFeldTyp.typText, myAbgleichString)
            ' A failed load aborts; after a successful load the branches below treat a Nothing
            ' myRec as having no stored decision.
            If import.actZielApplikation.loadRecordSel(myRec, myDefManuZuordnung, "*", mySel) = False Then
                Exit Sub
            End If
            Select Case myImportStatus
                ' Duplicate or outdated records must not keep a stored decision, so any existing
                ' entry is deleted by its system ID.
                Case typImportStatus.Duplikat, typImportStatus.Veraltet
                    'löschen
                    If Not myRec Is Nothing Then
                        import.actZielApplikation.deleteRecordsx(myDefManuZuordnung, "system_ID='" & myRec.actIDInstanz & "'")
                    End If

                ' This also covers undefiniert. An assignment removed by hand is stored with an
                ' empty destination ID.
                Case Else
                    ' Key fields are set only for a new entry; an existing entry keeps its key and
                    ' has destination and status overwritten.
                    If myRec Is Nothing Then
                        myRec = newObjektRecord(import.actZielApplikation, myDefManuZuordnung, "")
                        myRec.setValue("IDMainGroup", myDefAbgleichObjekt.actIDObjekt)
                        myRec.setValue("compareString", myAbgleichString)
                    End If

                    myRec.setValue("IDDestination", myIDimport)
                    myRec.setValue("importStatus", myImportStatus)
                    myRec.update()

            End Select

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the match condition used as compare string; empty when the record has no main group
    ''' or no condition could be built.
    ''' </summary>
    Public Function getAbgleichString(import As ClassImport, record As ClassObjektRecord) As String
        Dim sel As String = "", abgleichEigenschaften As New Collection, myDefHauptgruppe As ClassObjektDefinition

        getAbgleichString = ""
        Try
            myDefHauptgruppe = record.actDefinition.actHauptGruppe
            If myDefHauptgruppe Is Nothing Then Exit Function
            'über Eventhandler abfragen
            import.raiseGetUserAbgleichEigenschaften(myDefHauptgruppe, abgleichEigenschaften)
            ' An empty collection from the event handler means no user properties, so the main
            ' group's own match properties are used.
            If abgleichEigenschaften.Count = 0 Then
                abgleichEigenschaften = myDefHauptgruppe.getAbgleichEigenschaften
            End If
            'über Eventhandler abfragen
            import.raiseGetUserAbgleichSelektion(record, abgleichEigenschaften, sel, "")
            ' Handler text takes precedence; only an empty result builds the condition from the
            ' match properties.
            If sel = "" Then
                sel = getSelektionAbgleichFelder(record, abgleichEigenschaften)
            End If
            getAbgleichString = sel
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one condition per match property and joins them with AND; returns empty when a
    ''' mandatory field is missing.
    ''' </summary>
    Public Function getSelektionAbgleichFelder(record As ClassObjektRecord, abgleichEigenschaften As Collection) As String
        Dim myEig As ClassObjektEigenschaft, myValue As Object
        Dim myFeldSel As String = "", mySel As String = "", myCommand As String, myDefVater As ClassObjektDefinition
        Dim aktDbFeldTyp As dbFeldTyp

        getSelektionAbgleichFelder = ""
        Try
            'Selektion erstellen
            If Not checkAbgleichPflichtFelder(record, abgleichEigenschaften) Then Exit Function

            For Each myEig In abgleichEigenschaften
                myValue = record.getValue(myEig)

                ' Empty optional fields add no condition, so they do not narrow the match.
                If Not myEig.actAbgleichFeldPflicht And isNull(myValue, myEig.actDatentypUser) Then Continue For
                'Bei Zuordnung auf externe Objekte die ID bestimmen
                If myEig.actTyp = eigenschaftTyp.Kodierung Then
                    myDefVater = myEig.getUnterObjektDefinition(Nothing)
                    If Not myDefVater.actIsSystemObjekt Then
                        'das referenzierte Objekt zuordnen
                        myValue = getObjektZuordnung(record.actApplikation, myDefVater, nzStr(myValue))
                    End If
                End If

                myCommand = myEig.actGebundenAn

                ' Object properties never get an IS NULL test; for other types a value that is
                ' still empty, for example after the coding lookup, is matched with IS NULL.
                If Not myEig.actTyp = eigenschaftTyp.Objekt AndAlso isNull(myValue, myEig.actDatentypUser) Then
                    myFeldSel = myCommand & " IS NULL"
                Else
                    'im SQL-Aufruf einstellige Korrekturen vornehmen, um sogenannte IDs auswerten zu können!
                    If nichtTextAlsTextSpeichern(myEig) Then
                        myCommand = typeKonvertCommand(myCommand, myEig.actDatentypUser, myEig.actDatentypDb, True)
                        aktDbFeldTyp = myEig.actDatentypUser
                    ElseIf myEig.actDatentypUser = dbFeldTyp.typText And myEig.actDatentypDb = dbFeldTyp.typGanzeZahl Then
                        aktDbFeldTyp = myEig.actDatentypUser
                    Else
                        aktDbFeldTyp = myEig.actDatentypDb
                    End If

                    myFeldSel = myCommand & "=" & objToSqlConst(myValue, aktDbFeldTyp, True, "'")
                    ' Optional fields also accept rows where the column is empty, so a stored NULL
                    ' does not block the match.
                    If Not myEig.actAbgleichFeldPflicht Then
                        myFeldSel = appendBedingung(myFeldSel, myCommand & " IS NULL", "OR")
                    End If
                End If
                mySel = appendBedingung(mySel, myFeldSel, "AND")
            Next

            getSelektionAbgleichFelder = mySel
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False as soon as any mandatory match property is empty; an empty collection passes.
    ''' </summary>
    Private Function checkAbgleichPflichtFelder(record As ClassObjektRecord, abgleichEigenschaften As Collection) As Boolean
        Dim myEig As ClassObjektEigenschaft, myValue As Object

        'prüfen, ob die minimal notwendigen Pflichtfelder gesetzt sind
        checkAbgleichPflichtFelder = False
        Try
            For Each myEig In abgleichEigenschaften
                myValue = record.getValue(myEig)
                If myEig.actAbgleichFeldPflicht AndAlso isNull(myValue, myEig.actDatentypUser) Then
                    Exit Function
                End If
            Next

            Return True

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getLastObjektManAbgleich(feld As String) As String
        getLastObjektManAbgleich = ""
        Try
            ' Reads the last chosen object for the given key from the ManuellerAbgleich option
            ' section, defaulting to an empty string.
            getLastObjektManAbgleich = nzStr(actOptionsAllgemein.getOption("ManuellerAbgleich", feld, dbFeldTyp.typText, ""))
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Sub setLastObjektManAbgleich(feld As String, IDObjekt As String)
        Try
            ' Writes to the same option section and key that getLastObjektManAbgleich reads.
            actOptionsAllgemein.setOption("ManuellerAbgleich", feld, dbFeldTyp.typText, IDObjekt)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the matching form and passes the possibly changed mandatory objects back through the
    ''' ByRef argument.
    ''' </summary>
    Public Function showAbgleichFormular(vaterFrm As Window, import As ClassImport, info As String, selektionObjektListe As String, helpTheme As String, feldLastIDObjekt As String, ByRef pflichtObjekte As Collection, Optional nurHauptgruppenSelektieren As Boolean = True) As Boolean
        showAbgleichFormular = False
        Try
            Dim frm As New FormularManuellerAbgleich(import, info, helpTheme, selektionObjektListe, pflichtObjekte, feldLastIDObjekt, nurHauptgruppenSelektieren)
            openForm(frm, vaterFrm)
            ' Read after openForm returns, so the caller receives the form's current list; the
            ' result is True whatever the user did.
            pflichtObjekte = frm.actPflichtObjekte
            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Matches the relations of def again while showing a wait window sized to the number of
    ''' relation properties.
    ''' </summary>
    Public Function abgleichRelationen(vaterFrm As Window, import As ClassImport, def As ClassObjektDefinition) As Boolean
        Dim myEigCollRel As Collection, myEig As ClassObjektEigenschaft, myDefRel As ClassObjektDefinition
        Dim myWait As FormularWait = Nothing

        Try
            myEigCollRel = def.getRelationenEigenschaften

            myWait = openWait(vaterFrm, "Relationen zu '" & def.actBezeichnung & "' erneut abgleichen ...", myEigCollRel.Count)

            For Each myEig In myEigCollRel
                myDefRel = myEig.getUnterObjektDefinition(Nothing)
                ' Relations are matched again only if their match range is vaterOderGlobal or
                ' nurVaterUndObjekt. All others are skipped.
                Select Case myDefRel.actAbgleichBereich
                    Case ModulObjTypConst.typAbgleichBereich.vaterOderGlobal, ModulObjTypConst.typAbgleichBereich.nurVaterUndObjekt
                        ' Each relation is matched with its own label and selection, and the wait
                        ' window's progress object is passed along.
                        doAbgleich(import, myDefRel, False, True, myWait.actFortschritt, myEig.actBezeichnung, myEig.actRelationSelektion)
                End Select
            Next
            abgleichRelationen = True
            ' Exit Function still runs the Finally block, so the wait window is closed on success
            ' and after an error.
            Exit Function
        Catch ex As Exception
            showError(ex)
        Finally
            If myWait IsNot Nothing Then
                myWait.closeWait()
            End If
        End Try
    End Function
End Module
