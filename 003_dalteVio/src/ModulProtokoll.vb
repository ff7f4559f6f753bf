Option Compare Text

Imports elteTra

Public Module ModulProtokoll

    ''' <summary> 
    ''' Ermittelt die max. Anzahl von Historienebenen
    ''' </summary>
    ''' <returns> Anzahl der Ebenen, bei Fehler 4 (default)
    ''' </returns>
    Public Function getMaxHistorie(ByVal applikation As ClassDatenordnerBenutzer) As Integer
        ' 4 is both the option default and the value returned when reading the option fails.
        Dim erg As Integer = 4
        Try
            ' Die max. Anzahl Protokoll-Ebenen, die zu einem Datensatz ermittelt werden
            erg = nzInt(applikation.getGlobalDbOption("system", "MaxHistorie", ModulDatentypen.dbFeldTyp.typGanzeZahl, 4, False))

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Ermittelt Protokoll-Einträge: Wurde ein Feld geändert, so wird der Eintrag dem Datensatzprotokoll beigefügt.
    ''' Die verwendete Klasse Protokoll-Datensatz enthält intern das Protokoll aber auch eine übergeordnete Protokolleintrag-Zuordnungen, 
    ''' jedes Element dieser Liste besteht dass den erforderlichen Informationen, also einer ID, einem Datum, einer Userinfo, einer Liste
    ''' von Einträgen
    ''' Diese Einträge enthalten jeweils Angaben über geänderte Felder, so dass bei mehreren Eigenschaften der Ablauf des Veränderungsverlaufs
    ''' geordnet nachvollzogen werden kann
    ''' Diese Liste hat den Vorteil, dass sofort ersichtlich ist, wenn Änderungen zu mehrer Eigenschaften zusammenhängen,
    ''' z.B. Man trifft bei Erfassen einer Bestellung eine Bonitätsprüfung. Sie ergibt "Nur per Vorkasse"
    ''' Man setzt den Eintrag, ändert die Zahlmethode dementsprechend. Es werden dann 2 Felder geändert: status und zahlmethode. 
    ''' Später kann der status auf "ok" geändert werden, bei der Änderung von 'status' steht in der Protokolländerunsliste als Info
    ''' "Bonität ok erhalten." In Status wird der Wert "ok" hinzugefügt. Die Babnullung der Zahmethode stammt h
    ''' eutlich von dem Vorkassencode zuvor. 
    ''' </summary>
    ''' <returns>Gibt das Protokoll zurück, Nothing bei Fehler</returns>
    Public Function checkProtokoll(ByVal IDBenutzer As String,
                              ByVal record As ClassDbRecord,
                              ByVal def As ClassObjektDefinition,
                              protokollInfo As String,
                              ByRef isChanged As Boolean) As ClassProtokollDatensatz
        Dim erg As ClassProtokollDatensatz = Nothing
        Dim protokollSave As ClassProtokollSave = Nothing

        Try
            ' This is reset first, so the caller sees False on an early exit or an error.
            isChanged = False

            ' Protokolleinträge zusammensammeln
            Dim record_protokoll As String = nzStr(record.getValue("system_changes", True))

            ' The existing history is parsed from the record's system_changes text, and new
            ' changes are added on top of it.
            erg = New ClassProtokollDatensatz(def.actTableName, record_protokoll)

            Dim eigenschaften As Collection = def.getDefaultEigenschaften
            If eigenschaften Is Nothing Then
                ' With no properties, the parsed history is returned unchanged and isChanged stays
                ' False.
                Exit Try
            End If

            For Each objEigenschaft As ClassObjektEigenschaft In eigenschaften

                If objEigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Funktion Then
                    ' Eigenschaft, die aus anderer errechnet wird, braucht so nicht protokolliert werden
                    Continue For
                End If

                ' Protokoll-Gebundene-Felder sind nicht zu protokollieren
                Select Case objEigenschaft.actGebundenAn
                    ' These bookkeeping fields are written by the save itself. Logging them would
                    ' record a change on every save. The match ignores case because of Option
                    ' Compare Text.
                    Case "system_last_change_at",
                            "system_changes",
                            "system_lock_IDcomputer",
                            "system_lock_info",
                            "system_ImportDestID",
                            "system_ImportStatus",
                            "system_last_change_IDUser",
                            "system_last_change_info",
                            "system_id_replication"
                        Continue For
                End Select

                Dim hatChange As Boolean = False

                Dim value As Object = record.getValue(objEigenschaft.actGebundenAn, True)

                ' The neutral string form is what gets stored, so later comparisons use the same
                ' format.
                Dim neu As String = ModulDatentypenSystem.dataToStringNeutralSystem(value)

                Dim feldProtokoll As ClassProtokollFeld = Nothing

                ' Herausfinden ob es im Protokoll einen Eintrag gibt
                feldProtokoll = erg.findFeld(objEigenschaft.actGebundenAn)


                ' wenn Wert NULL dann kein Eintrag (wenn vorher leer dann eigentlich auch kein Eintrag)

                If feldProtokoll Is Nothing Then
                    ' es gab vorher keinen Wert, also Änderung wenn aktuell gesetzt!
                    If objEigenschaft.actDatentypDb = ModulDatentypen.dbFeldTyp.typJaNein Then
                        ' bei boolschen Zahlen, leere werden als false verstanden
                        ModulDatentypen.konvertData(value, ModulDatentypen.dbFeldTyp.typJaNein, value)
                        ' Booleans with no history count as changed only when True, so empty or
                        ' False creates no first entry.
                        hatChange = CBool(value)

                    Else
                        If ModulDatentypenSystem.isNullObj(value) Then
                            hatChange = False
                        Else
                            ' es gibt einen aktuellen Wert, der nicht leer ist
                            hatChange = True
                        End If
                    End If
                Else
                    ' A field found in the history must have at least one change. Item is 1-based,
                    ' so this compares with its first entry.
                    Dim alt As String = CType(feldProtokoll.actÄnderungen.Item(1), ClassProtokollChange).actText
                    ' The comparison ignores case, so "ok" changed to "OK" is not logged.
                    hatChange = (neu <> alt)
                End If

                If hatChange Then

                    ' One save is created lazily and shared by all fields changed in this call. If
                    ' nothing changed, no save is added.
                    If protokollSave Is Nothing Then

                        Dim stamp As Date = Now
                        ' Now is read once, so date and millisecond belong to the same instant.
                        ' mischeProtokoll matches saves on that pair.
                        protokollSave = erg.addSave(stamp, stamp.Millisecond, IDBenutzer, protokollInfo)
                    End If

                    erg.addChange(protokollSave,
                                    objEigenschaft.actGebundenAn,
                                    neu,
                                    "")
                    isChanged = True
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return erg
    End Function
    ''' <summary>
    ''' Aktualisiert einen Datensatz mit einem Protokoll-Datensatz
    ''' </summary>
    Public Function updateDatensatz(ByVal def As ClassObjektDefinition,
                                    ByVal nachRecord As ClassDbRecord,
                                    ByVal datensatzProtokoll As ClassProtokollDatensatz,
                                    ByVal nachMaxHistorie As Integer,
                                    ByVal vonRecord As ClassDbRecord) As Boolean
        Dim erg As Boolean = False
        Dim value As Object = Nothing
        Try
            ' Protokolle aktualisieren
            ' geänderte Werte eintragen
            For Each feld As ClassProtokollFeld In datensatzProtokoll.actFelder
                ' es muss mindestens anfangs-Wert und dieser Wert übereinstimmen
                If feld.actÄnderungen.Count > 0 Then
                    ' Only the field's first change is checked.
                    Dim aend As ClassProtokollChange = CType(feld.actÄnderungen.Item(1), ClassProtokollChange)
                    ' Die tempNew-Einträge zeigen evon wegen Übernahme zus neuer Record, also wegen "Übernehmen Persistent"
                    ' hier werden die Datensätze aktualisiert
                    If aend.actSave.actTempNew Then
                        Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(feld.actGebundenesFeld, True)
                        If Not eigenschaft Is Nothing Then
                            ' Values that don't convert to the property's user type are skipped
                            ' silently.
                            If stringToData(aend.actText, eigenschaft.actDatentypUser, value) Then
                                nachRecord.setValue(eigenschaft.actGebundenAn, value, False)
                            End If
                        End If
                    End If
                End If
            Next

            '' History-Änderungen setzen
            Dim changeList As String = datensatzProtokoll.getChangeList(nachMaxHistorie)
            nachRecord.setValue("system_changes", changeList, True)

            Dim save As ClassProtokollSave = datensatzProtokoll.getLastSave
            If Not save Is Nothing Then
                ' User and info come from the last save, so both fields describe the same save.
                nachRecord.setValue("system_last_change_IDUser", save.actIDBenutzer, False)
                nachRecord.setValue("system_last_change_info", save.actInfo, False)
            End If
            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Ermittelt einen Record aus einem Protokoll
    ''' </summary>
    Public Function getChangeRecord(ByVal applikation As ClassDatenordnerBenutzer,
                                    ByVal def As ClassObjektDefinition,
                                    protokoll As ClassProtokollDatensatz,
                                    ByVal abDatum As Date?,
                                    ByVal ohneTemp As Boolean) As ClassDbRecord
        Dim erg As New ClassDbRecord(False)
        Dim value As Object = Nothing
        Try

            For Each feld As ClassProtokollFeld In protokoll.actFelder
                If feld.actÄnderungen.Count = 0 Then
                    Continue For
                End If
                Dim aend As ClassProtokollChange = CType(feld.actÄnderungen.Item(1), ClassProtokollChange)

                Dim save As ClassProtokollSave = aend.actSave
                ' With ohneTemp, fields whose first change comes from a merged temp-new save are
                ' left out.
                If (ohneTemp) And (save.actTempNew) Then
                    ' temporäre werden nicht ergänzt
                    Continue For
                End If
                If (abDatum.HasValue) Then
                    ' Only saves strictly after abDatum count. A save stamped exactly at abDatum
                    ' is excluded.
                    If save.actDatum <= abDatum.Value Then
                        Continue For
                    End If
                End If
                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(feld.actGebundenesFeld, False)
                If Not eigenschaft Is Nothing Then
                    If stringToData(aend.actText, eigenschaft.actDatentypUser, value) Then
                        ' Values that can't be converted are not added, so the record holds only
                        ' convertible fields.
                        erg.add(feld.actGebundenesFeld, value)
                    End If
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function
    ''' <summary>
    ''' Prüft ob es einen Protokolldatensatz mit temporären neuen Einträgen gibt. si sich also von sich geändert hat. Die Protokollierung erfolge über einen anderen Weg
    ''' </summary>
    Public Function protokollGeändert(ByVal protokollDatensatz As ClassProtokollDatensatz) As Boolean
        Dim erg As Boolean = False
        Try
            For Each save As ClassProtokollSave In protokollDatensatz.actSaves
                If save.actTempNew Then
                    erg = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function
    ''' <summary>
    ''' mischt ein Protokoll ins bestehende ein
    ''' </summary>
    Public Sub mischeProtokoll(ByVal protokollDatensatz As ClassProtokollDatensatz,
                               ByVal insertProtokoll As ClassProtokollDatensatz,
                               ByVal def As ClassObjektDefinition)
        Try
            ' Table names are compared without regard to case.
            If protokollDatensatz.actTabelle <> insertProtokoll.actTabelle Then
                aBMsgBox("Die Protokoll-Einträge können nicht zusammengefügt werden, da sie sich auf unterschiedliche Tabellen beziehen!")
                Exit Sub
            End If

            ' Existing temp flags are cleared first, so after the merge only the saves inserted
            ' here are marked temp-new.
            protokollDatensatz.setTempNew(False)

            For Each eigenschaft As ClassProtokollSave In insertProtokoll.actSaves
                ' Saves are matched by date and millisecond. Merging the same protocol twice adds
                ' nothing the second time.
                Dim protokollSave As ClassProtokollSave = protokollDatensatz.findSave(eigenschaft.actDatum,
                                                                                      eigenschaft.actMillisekunden)
                If protokollSave Is Nothing Then
                    protokollSave = protokollDatensatz.addSave(eigenschaft.actDatum,
                                                               eigenschaft.actMillisekunden,
                                                               eigenschaft.actIDBenutzer,
                                                               eigenschaft.actInfo)
                    protokollSave.actTempNew = True
                    ' Nun die Änderungen ergänzen
                    For Each feldProtokoll As ClassProtokollFeld In insertProtokoll.actFelder
                        ' Das Feld muss in der Objektdefinition enthalten sein
                        If Not def.findEigenschaft(feldProtokoll.actGebundenesFeld, False) Is Nothing Then
                            For Each aenderung As ClassProtokollChange In feldProtokoll.actÄnderungen
                                ' This is a reference comparison: only changes belonging to this
                                ' exact save of insertProtokoll are copied.
                                If aenderung.actSave Is eigenschaft Then
                                    protokollDatensatz.addChange(protokollSave,
                                                                 feldProtokoll.actGebundenesFeld,
                                                                 aenderung.actText,
                                                                 "")
                                    ' At most one change per field is taken for each save.
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Module
