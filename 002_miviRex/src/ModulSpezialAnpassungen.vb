' One-off data migrations run during a program update, each taking a database interface and
' returning True only when every step finished. Most routines load records, rewrite a few columns,
' stamp the change info and save each record back one at a time. A failure leaves ergebnis False
' through Exit Try, but records already saved stay changed, and exceptions go to showError. The
' four KFZ routines take the same felderAlt collection of old field names, which
' checkCopyKFZFelderÖsterreich builds from the Properties table. Option Compare Text makes every
' =, <>, Select Case and InStr comparison here case-insensitive.
Option Compare Text
Imports System.Windows
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulSonstiges
Imports elteTra.ModulSql
Imports elteTra.ModulDatei
Imports elteTra.ModulDatenbank
Imports dalteVio
Imports dalteVio.ModulModulRechte
Imports dalteVio.ModulApplikationExt
Imports dalteVio.ModulPasswords
Imports dalteVio.ModulProvision
Imports dalteVio.ModulDateTimeEx
Public Module ModulSpezialAnpassungen
    ''' <summary>
    ''' system_ID of the Objects row whose form_order the KFZ routines edit. Several SQL filters
    ''' further down repeat this value as a literal, so both must change together.
    ''' </summary>
    Const IDObjektKFZÖsterreich = "1000138"

    'Sortierung zurücksetzen, wenn ein Satz bereits in der Sortierung in einer Hauptgruppe vorhanden ist
    Public Function anpassungSortierungBeiGleicherSortierungInHauptgruppe(dbInterfaceUser As ClassDatenbank) As Boolean
        ' Every Exit Try below leaves this False, so only a run that reaches the end of the Try
        ' reports success.
        Dim ergebnis As Boolean = False
        Try
            ' Picks rows that belong to a different main group and have the same order_by as that
            ' main group's own row. For example, main group G with order_by 5 and child C
            ' (IDMain_Group = G, order_by 5) selects C. G itself is excluded by IDMain_Group <>
            ' system_ID.
            Dim filter As String = "NOT IDMain_Group IS NULL AND IDMain_Group <>system_ID AND (SELECT order_by FROM Objects as Hauptgruppen WHERE Hauptgruppen.system_id=objects.IDMain_group)=order_by"
            ' Loads only the key and the sort column, and the update below matches on system_ID as
            ' text.
            Dim sätzeList As ClassDbRecordList = dbInterfaceUser.loadRecords("Objects", filter, "system_ID,order_by", "", 0)
            If sätzeList Is Nothing Then Exit Try
            For Each record As ClassDbRecord In sätzeList
                record.setValue("order_by", Nothing, True)
                ' Records are cleared one by one, so a failed update stops the loop with the
                ' earlier records already reset.
                If Not dbInterfaceUser.update("objects", "system_ID", record, dbFeldTyp.typText) Then Exit Try
            Next

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

    'anpassung der Modulrechte auf gesamte Gruppe
    Public Function anpassungModulRechte(dbInterfaceUser As ClassDatenbank, ByVal kundennummer As String, ByVal applListe As String, ByVal programmOrdner As String) As Boolean
        Dim ergebnis As Boolean = False
        Dim prgDb As ClassDatenbank = Nothing
        Try
            ' Only non-admin groups are considered. Their parsed options blob is where the module
            ' rights live.
            Dim dsGroups As ClassDbRecordList = dbInterfaceUser.loadRecords("Users_Groups", "is_admin=0", "system_ID,system_idObject, options, IDparent_user_group", "", 0)
            If dsGroups Is Nothing Then Exit Try
            ' The program database is opened only to read the list of modules that are forbidden
            ' by default. The Finally block closes it on every path.
            prgDb = New ClassOleDbDatenbank(ModulDatenbank.getTimeoutSec, programmOrdner & "\aBProgram.mdb", "", "", kennwortAnpassen("{database-password}"), "")
            If Not prgDb.open Then Exit Try
            Dim standardVerboten As Collection = ModulModulRechte.getModuleStandardVerboten(kundennummer, applListe, prgDb)

            For Each record As ClassDbRecord In dsGroups
                ' The options column holds a sectioned parameter string. It is parsed here, edited
                ' in the "Module" section and serialised back before the update.
                Dim options As New ClassParameter(nzStr(record.getValue("options")))
                Dim IDObjekt As String = nzStr(record.getValue("system_IDObject"))
                Dim IDParent As String = nzStr(record.getValue("IDparent_user_group"))
                If options.existAbschnitt("Module") Then
                    ' A missing ModulFilter reads as 0 and is cast to the filter enum.
                    Dim optionFilter As optionUserFilter = CInt(options.getPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, 0))
                    Select Case optionFilter
                        ' The group inherits from its parent, so it is neither changed nor
                        ' written. Continue For skips the update at the loop end.
                        Case optionUserFilter.groupFilter
                            'nichts tun
                            Continue For

                        ' An unrestricted group is turned into a filtered one whose forbidden list
                        ' is exactly the standard list.
                        Case optionUserFilter.noFilter
                            If Not options.setPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.filter) Then Exit Try
                            If Not options.setPara("Module", "ModulListe", dbFeldTyp.typText, collectionToListe(standardVerboten, ",")) Then Exit Try

                        Case optionUserFilter.filter
                            ' Merges the existing list with the standard one. Each standard entry
                            ' not already present as a key is appended, keyed by its own name, so
                            ' existing entries and their order are kept.
                            Dim userList As Collection = listeToCollection(nzStr(options.getPara("Module", "ModulListe", dbFeldTyp.typText, "")), ",")
                            For Each entry As String In standardVerboten
                                If Not userList.Contains(entry) Then userList.Add(entry, entry)
                            Next
                            options.setPara("Module", "ModulListe", dbFeldTyp.typText, collectionToListe(userList, ","))

                    End Select

                Else
                    ' Without a Module section, the outcome depends only on the parent: subgroups
                    ' inherit, and top-level groups get the standard forbidden list.
                    If IDParent <> "" Then 'nur die Admingruppe soll volle Rechte bekommen
                        If Not options.setPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.groupFilter) Then Exit Try
                    Else
                        If Not options.setPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.filter) Then Exit Try
                        If Not options.setPara("Module", "ModulListe", dbFeldTyp.typText, collectionToListe(standardVerboten, ",")) Then Exit Try
                    End If
                End If
                ' The edited parameters must be written back into the record before the update, or
                ' the change is lost.
                record.setValue("options", options.getParaString)
                If Not dbInterfaceUser.update("Users_Groups", "system_ID", record, dbFeldTyp.typText) Then Exit Try
            Next
            ergebnis = True
        Catch ex As Exception
            showError(ex)
        Finally
            ' Runs after success, Exit Try and exceptions alike, so the program database is never
            ' left open.
            If prgDb IsNot Nothing Then prgDb.close()
        End Try

        Return ergebnis
    End Function

    'durch den anderen Vertrag sind manche Felder in KFZ Österreich nicht mehr nötig. Diese werden gelöscht, weil sie im Suchen- und Filtern- Assistenten erscheinen und dortnichts zu suchen ist
    Public Function kfzFelderÖsterreichLöschen(dbInterfaceUser As ClassDatenbank, felderAlt As Collection) As Boolean
        Dim ergebnis As Boolean = False
        Dim IDProperties As String = ""
        Dim updateSQL As String
        Dim record As ClassDbRecord = Nothing

        Try
            ' An empty field list counts as success and touches nothing.
            If felderAlt.Count = 0 Then
                ergebnis = True
                Exit Try
            End If

            ' A False return means a load error. A True return with no record means the mask row
            ' is missing, which the next check reports.
            If Not dbInterfaceUser.loadRecord(record, "Objects", IDObjektKFZÖsterreich, "system_ID,form_order", "system_ID") Then Exit Try

            If record Is Nothing Then
                aBMsgBox("KFZ-Maske nicht gefunden!")
                Exit Try
            End If
            ' The form order is a list of field names. Fields are removed from it by key below.
            Dim formList As Collection = listeToCollection(nzStr(record.getValue("form_order")))

            For Each feld As String In felderAlt
                Dim IDProperty As String = ""
                ' Only these seven old fields have a property to delete. Any other name is only
                ' removed from the form order. E.g. felderAlt = Daten26, Daten99 gives IDProperties
                ' "'1059296448'".
                Select Case feld
                    Case "Daten26" : IDProperty = "1059296448"
                    Case "Daten18" : IDProperty = "-428135408"
                    Case "Daten4" : IDProperty = "-849622321"
                    Case "Daten7" : IDProperty = "1196336714"
                    Case "Daten8" : IDProperty = "-759580925"
                    Case "Daten20" : IDProperty = "-525455170"
                    Case "Daten14" : IDProperty = "-514268937"
                End Select
                ' Builds the quoted, comma-separated IN list. For example, Daten4 followed by
                ' Daten7 gives "'-849622321','1196336714'".
                If IDProperty <> "" Then
                    If IDProperties <> "" Then IDProperties = IDProperties & ","
                    IDProperties = IDProperties & "'" & IDProperty & "'"
                End If
                ' Names that are not in the form order are silently skipped.
                If formList.Contains(feld) Then formList.Remove(feld)
            Next


            ' The mask is saved before the properties are touched. If this update fails, no
            ' property is marked.
            record.setValue("form_order", collectionToListe(formList))
            record.setValue("system_last_change_info", "Online-Update")
            ' Clearing the user id together with the "Online-Update" info marks the change as made
            ' by the update rather than by a person.
            record.setValue("system_last_change_IDUser", Nothing)
            If Not dbInterfaceUser.update("Objects", "system_ID", record) Then Exit Try

            If IDProperties <> "" Then
                ' A soft delete: the rows stay and get the current time as system_delete_at plus
                ' the default change info, so they drop out of views that filter on
                ' system_delete_at IS NULL.
                updateSQL = "UPDATE Properties SET system_delete_at=" & objToSqlConst(Now, True) & "," & getDefaultChangeInfo() & " WHERE system_ID IN (" & IDProperties & ")"
                dbInterfaceUser.execute(updateSQL)
            End If
            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    'durch den anderen Vertrag sind manche Felder in KFZ Österreich nicht mehr nötig. Diese werden verschoben. Datum:07.04.2015
    Public Function kfzFelderÖsterreichVerschieben(dbInterfaceUser As ClassDatenbank, felderAlt As Collection) As Boolean
        Dim ergebnis As Boolean = False
        Dim bounds As String = ""
        Dim record As ClassDbRecord = Nothing
        Dim formList As Collection
        Dim ankerFeld As String
        Dim feldNr As String
        Dim feldNeu As String
        ' The seven target fields, keyed by name. Targets that receive an old field are removed
        ' from it, and the ones left over are appended after "Info" further down.
        Dim notizFeld As New Collection
        Dim updateSql As String

        Try
            If felderAlt.Count = 0 Then
                ergebnis = True
                Exit Try
            End If

            If Not dbInterfaceUser.loadRecord(record, "Objects", IDObjektKFZÖsterreich, "system_ID,system_last_change_info,system_last_change_IDUser,form_order", "system_ID") Then Exit Try

            If record Is Nothing Then
                aBMsgBox("KFZ-Maske nicht gefunden!")
                Exit Try
            End If

            notizFeld.Add("Daten71", "Daten71")
            notizFeld.Add("Daten72", "Daten72")
            notizFeld.Add("Daten73", "Daten73")
            notizFeld.Add("Daten74", "Daten74")
            notizFeld.Add("Daten75", "Daten75")
            notizFeld.Add("Daten76", "Daten76")
            notizFeld.Add("Daten77", "Daten77")

            formList = listeToCollection(nzStr(record.getValue("form_order")))
            ' Daten71 in the form order marks a move that already ran. In that case the whole
            ' rewrite, including the property renaming, is skipped, and the routine still returns
            ' True, so it can safely run again.
            If Not formList.Contains("Daten71") Then
                ' Moved fields go after the last form entry, or after the second-to-last when the
                ' last is "Notizen", so they stay in front of the notes. The form order must hold
                ' at least one entry, or two when the last is "Notizen".
                ankerFeld = nzStr(formList.Item(formList.Count))
                If ankerFeld = "Notizen" Then
                    ankerFeld = nzStr(formList.Item(formList.Count - 1))
                End If

                For Each feld As String In felderAlt
                    feldNr = ""
                    Select Case feld
                        Case "Daten26" : feldNr = "Daten71"
                        Case "Daten18" : feldNr = "Daten72"
                        Case "Daten4" : feldNr = "Daten73"
                        Case "Daten7" : feldNr = "Daten74"
                        Case "Daten8" : feldNr = "Daten75"
                        Case "Daten20" : feldNr = "Daten76"
                        Case "Daten14" : feldNr = "Daten77"
                    End Select
                    If feldNr <> "" Then
                        ' Order matters here. The new field is first inserted right after the old
                        ' one, taking its place; then the old field is removed and re-added after
                        ' the anchor. For example, "X,Daten26,Y,Info,Notizen" with anchor "Info"
                        ' becomes "X,Daten71,Y,Info,Daten26,Notizen". Every old field must be in
                        ' the form order, because Remove and the After-key insert need existing
                        ' keys.
                        If Not formList.Contains(feldNr) Then formList.Add(feldNr, feldNr,, feld)
                        formList.Remove(feld)
                        ' Each moved field is inserted directly after the same anchor, so later
                        ' fields end up in front of earlier ones.
                        formList.Add(feld, feld,, ankerFeld)
                        notizFeld.Remove(feldNr)
                    End If
                Next

                For Each feld As String In notizFeld
                    ' Targets without a matching old field are placed after the "Info" entry,
                    ' which must exist in the form order whenever any target remains.
                    If Not formList.Contains(feld) Then formList.Add(feld, feld,, "Info")
                Next

                record.setValue("form_order", collectionToListe(formList))
                record.setValue("system_last_change_info", "Online-Update")
                record.setValue("system_last_change_IDUser", Nothing)
                If Not dbInterfaceUser.update("Objects", "system_ID", record) Then Exit Try

                ' Marks the properties bound to the moved fields as old: segment "ALT" and a "
                ' ALT" suffix on the name, e.g. "KW 1" becomes "KW 1 ALT". The RIGHT(name,3)
                ' condition keeps a rerun from adding the suffix twice. The IDObject literal
                ' equals IDObjektKFZÖsterreich.
                updateSql = "UPDATE Properties SET segment='ALT', name=name + ' ALT', " & getDefaultChangeInfo() & " WHERE IDObject='1000138' AND bound_on IN (" & collectionToListeSQL(felderAlt, ",") & ") AND RIGHT(name,3)<>'ALT'"
                If Not dbInterfaceUser.execute(updateSql) Then Exit Try
            End If

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    'Feldinhalte von den Standardfeldern auf die Notiz- und Ergebnisfelder in der KFZ-Maske kopieren.
    'Vorher die entsprechenden Einstellungen aus dem Property holen und die Formel in der Formelkalkulation an der aBRechner-DB anpassen
    Public Function kfzFelderÖsterreichKopieren(dbInterfaceUser As ClassDatenbank, felderAlt As Collection, ByVal programmOrdner As String, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim prgDb As ClassProgrammDatenbank = Nothing

        Try
            If felderAlt.Count = 0 Then
                ergebnis = True
                Exit Try
            End If

            Dim getFromProp As Object = ""
            ' Reads the formula text stored on one fixed Properties row. An empty formula disables
            ' the calculation of Daten72 further down.
            If Not dbInterfaceUser.dLookup("Properties", "formula", "32BADC93-5DA2-4421-944F-6954D2773F25", getFromProp, "", "system_ID") Then Exit Try
            Dim formel As String = nzStr(getFromProp)
            ' The program database is opened only when there is a formula to evaluate. The
            ' calculation block checks formel again before using prgDb, so prgDb is never used
            ' while it is Nothing.
            If formel <> "" Then
                prgDb = New ClassProgrammDatenbank(programmOrdner) 'prgdb muss drinnen sein, weil nach Änderung des Programmordners im Setup die prgDb umgebogen wird.
                If Not prgDb.open Then Exit Try
            End If

            'alle Sätze holen
            Dim felderString As String = collectionToListe(felderAlt, ",") & ",Daten71,Daten72,Daten73,Daten74,Daten75,Daten76,Daten77,system_ID,system_idObject,system_last_change_info,system_last_change_IDUser"
            ' Only live rows of the KFZ object; the literal equals IDObjektKFZÖsterreich.
            Dim filter As String = "system_idObject='1000138' AND system_delete_at IS NULL"
            Dim sätzeList As ClassDbRecordList = dbInterfaceUser.loadRecords("Data_VerträgeSparten", filter, felderString, "")
            If sätzeList Is Nothing Then Exit Try
            Dim felderTyp As dbFeldTyp
            Dim anzahl As Integer = sätzeList.Count
            Dim neueFelder As String
            Dim newValue As Object
            Dim count As Integer = 0
            fortschritt.setCount(anzahl)
            For Each record As ClassDbRecord In sätzeList
                count += 1
                ' A False return from the progress object ends the run with False, leaving the
                ' records already saved as they are.
                If Not fortschritt.update(count, "Felder auf KFZ-Maske umkopieren: " & count & "/" & anzahl) Then Exit Try
                For Each feld As String In felderAlt
                    neueFelder = ""
                    ' Daten18 has no case, so it is not copied. Its target Daten72 is filled by
                    ' the formula below instead. felderTyp is only read when a mapping was found.
                    Select Case feld
                        Case "Daten26" : neueFelder = "Daten71" : felderTyp = dbFeldTyp.typText
                        Case "Daten4" : neueFelder = "Daten73" : felderTyp = dbFeldTyp.typText
                        Case "Daten7" : neueFelder = "Daten74" : felderTyp = dbFeldTyp.typDezimalzahl
                        Case "Daten8" : neueFelder = "Daten75" : felderTyp = dbFeldTyp.typGanzeZahl
                        Case "Daten20" : neueFelder = "Daten76" : felderTyp = dbFeldTyp.typDatum
                        Case "Daten14" : neueFelder = "Daten77" : felderTyp = dbFeldTyp.typJaNein
                    End Select
                    If neueFelder <> "" Then
                        ' The old value is read as text and converted in place to the target type.
                        ' If the conversion fails, the target field keeps its previous value.
                        ' Dates also pass through checkDate before being stored.
                        newValue = nzStr(record.getValue(feld))
                        If konvertData(newValue, felderTyp, newValue) Then
                            If felderTyp = dbFeldTyp.typDatum Or felderTyp = dbFeldTyp.typDatumUhrzeit Then
                                newValue = checkDate(newValue)
                            End If
                            record.setValue(neueFelder, newValue)
                        End If
                    End If
                Next

                'Berechnungen
                If formel <> "" And felderAlt.Count = 7 Then
                    Dim ergebnisWert As String
                    ' Each {DatenNN} placeholder is replaced, ignoring case, by the copied value
                    ' rendered as a SQL constant of its type. For example, "{Daten74} * 2" becomes
                    ' the Daten74 constant followed by " * 2".
                    ergebnisWert = Replace(formel, "{Daten71}", nzStr(getSQLConst(record, "Daten71", dbFeldTyp.typText, False)), , , vbTextCompare)
                    ergebnisWert = Replace(ergebnisWert, "{Daten73}", nzStr(getSQLConst(record, "Daten73", dbFeldTyp.typText, False)), , , vbTextCompare)
                    ergebnisWert = Replace(ergebnisWert, "{Daten74}", nzStr(getSQLConst(record, "Daten74", dbFeldTyp.typDezimalzahl, False)), , , vbTextCompare)
                    ergebnisWert = Replace(ergebnisWert, "{Daten75}", nzStr(getSQLConst(record, "Daten75", dbFeldTyp.typGanzeZahl, False)), , , vbTextCompare)
                    ergebnisWert = Replace(ergebnisWert, "{Daten76}", nzStr(getSQLConst(record, "Daten76", dbFeldTyp.typDatum, False)), , , vbTextCompare)
                    ergebnisWert = Replace(ergebnisWert, "{Daten77}", nzStr(getSQLConst(record, "Daten77", dbFeldTyp.typJaNein, False)), , , vbTextCompare)

                    getFromProp = Nothing
                    Dim recordDummy As ClassDbRecord = Nothing
                    ' The expression is evaluated by the program database as a SELECT column
                    ' aliased Ergebnis. On failure the user chooses: No aborts the run, and Yes
                    ' saves this record without a value for Daten72.
                    If Not prgDb.actPrgDbInterface.loadRecordSel(recordDummy, "formula_dummy", "", ergebnisWert & " AS Ergebnis", True) Then
                        If aBMsgBoxX("Fehler bei der Auswertung der Formel zur Berechnung der motorbezogenen Versicherungssteuer. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then Exit Try
                    End If
                    If recordDummy IsNot Nothing Then
                        ' The result is stored as formatted decimal text.
                        record.setValue("Daten72", dataToString(recordDummy.getValue("Ergebnis"), dbFeldTyp.typDezimalzahl, True))
                    End If
                End If
                record.setValue("system_last_change_info", "Online-Update")
                record.setValue("system_last_change_IDUser", Nothing)
                If Not dbInterfaceUser.update("Data_VerträgeSparten", "system_ID", record) Then Exit Try
            Next
            ' The progress display is reset only on the success path.
            fortschritt.reset()
            ergebnis = True
        Catch ex As Exception
            showError(ex)
        Finally
            If prgDb IsNot Nothing Then prgDb.close()
        End Try

        Return ergebnis

    End Function

    ''' <summary>
    ''' Turns a record field into a SQL constant of the given type. The stored text is converted to
    ''' the typed value, a null becomes Nothing, and objToSqlConst formats the result; sqlFormat is
    ''' passed through unchanged. A failed conversion or an exception returns Nothing.
    ''' </summary>
    Public Function getSQLConst(record As ClassDbRecord, feld As String, feldDatentyp As dbFeldTyp, sqlFormat As Boolean) As Object
        Dim getData, result As Object
        getData = Nothing : result = Nothing
        Try
            If Not stringToData(nzStr(record.getValue(feld)), feldDatentyp, getData) Then Exit Try
            If isNullObj(getData) Then getData = Nothing
            result = objToSqlConst(getData, feldDatentyp, sqlFormat)
        Catch ex As Exception
            showError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the old field names (bound_on) whose property has the expected label, or Nothing
    ''' after an error. Without nameZusatz a prefix match is enough; with it, the name must equal
    ''' the label plus " " and the suffix, e.g. "ALT" with Daten7 needs "KW 1 ALT". The exact
    ''' comparisons ignore case under Option Compare Text, while StartsWith is unaffected by that
    ''' option and compares case-sensitively. Items are added without keys, so a field with several
    ''' matching properties appears several times.
    ''' </summary>
    Public Function checkCopyKFZFelderÖsterreich(dbInterfaceUser As ClassDatenbank, Optional nameZusatz As String = "") As Collection
        Dim listAllFelder As New Collection
        Dim felder As Collection = Nothing
        Dim records As ClassDbRecordList

        Try
            ' Prepends the separating space once, so each exact comparison below is a plain
            ' concatenation.
            If nameZusatz <> "" Then nameZusatz = " " & nameZusatz
            ' The seven old fields of the KFZ object; the literal equals IDObjektKFZÖsterreich.
            records = dbInterfaceUser.loadRecords("Properties", "IDObject='1000138' AND bound_on IN ('Daten26','Daten18','Daten4','Daten7','Daten8','Daten20','Daten14')", "bound_on, name,formula")
            If records Is Nothing Then Exit Try
            For Each record As ClassDbRecord In records
                Dim bounds As String = nzStr(record.getValue("bound_on"))
                Dim name As String = nzStr(record.getValue("name"))
                Select Case bounds
                    Case "Daten26"
                        If nameZusatz = "" Then
                            If name.StartsWith("ZW") Or name.StartsWith("Zahlungsweise") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Zahlungsweise" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten18"
                        If nameZusatz = "" Then
                            If name.StartsWith("Motor. Vers. Steuer") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Motor. Vers. Steuer" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten4"
                        If nameZusatz = "" Then
                            If name.StartsWith("Art des Fzg.") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Art des Fzg. 1" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten7"
                        If nameZusatz = "" Then
                            If name.StartsWith("KW") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "KW 1" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten8"
                        If nameZusatz = "" Then
                            If name.StartsWith("Hubraum") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Hubraum 1" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten20"
                        If nameZusatz = "" Then
                            If name.StartsWith("Erstm. Zulassung") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Erstm. Zulassung 1" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                    Case "Daten14"
                        If nameZusatz = "" Then
                            If name.StartsWith("Kat") Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        Else
                            If name = "Katalysator 1" & nameZusatz Then
                                listAllFelder.Add(bounds, Nothing)
                            End If
                        End If

                End Select
            Next
            ' The result is handed over only after the loop completes, so callers get either the
            ' full list or Nothing.
            felder = listAllFelder
        Catch ex As Exception
            showError(ex)
        End Try
        Return felder
    End Function

    'im Zuge des neuen Mehrzweckfeldes muss ein Fehler beseitigt werden in dem evtl. Risiken als Vater gespeichert wurden, obwohl sie Kind sind.
    'Dadurch wurden ihre Vertragsdatensätze Papierkorb-Lösch-weitergegeben. Beim nächsten Import musste nun aber zurückgeholt werden.
    'Das hat dazu geführt, dass die Risiken nicht korrekt werden und somit die Lösch-Kennzeichnung falsch gesetzt wurde.
    'Achtung: das hat auch dazu geführt, dass die Risiken NOCH nicht von den Kindern der rückgeholten Verträge erreicht werden konnten. Somit dürfen sie in KEINEM Fall in den Papierkorb geschoben werden, weil sonst die "Kinder" gelöschte Väter hätten
    Public Sub deleteRisks(zugriffUser As ClassDatenordnerZugriffServer, fortschritt As ClassFortschritt)
        Dim filter, felder, sql, IDRisiko As String
        Dim record As ClassDbRecord
        Dim vaterLöschDatum As Date
        Dim anzahl, count As Integer
        count = 0

        Try
            ' The flag is set before the user is asked and cleared only after both passes succeed.
            ' Declining, a cancelled progress or any error leaves it True.
            zugriffUser.doSetOption("Update\RisksMustBeDeleted", dbFeldTyp.typJaNein, True)

            If aBMsgBoxX("Durch ein Problem bei der Löschweitergabe im GDV-/OMDS-Import wurden evtl. Risiko-Datensätze nicht korrekt in den Papierkorb verschoben. Dieses Problem wurde beseitigt und die betroffenen Datensätze werden nun nachträglich gelöscht! Dieser Vorgang kann einige Minuten dauern. Beachten Sie auch, dass ein evtl. späterer Datenabgleich länger dauern kann als üblich. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes) = MessageBoxResult.No Then Exit Try

            ' Base set: live rows that point to a parent risk.
            Dim filterBasis As String = "system_delete_at IS NULL AND NOT IDVaterRisiko IS NULL"

            felder = "system_ID"
            ' Pass 1 selects children whose parent row does not exist at all. These are deleted
            ' outright rather than moved to the recycle bin.
            filter = filterBasis & " AND (SELECT COUNT(system_ID) FROM Data_VerträgeSparten AS Väter WHERE Väter.system_ID=Data_VerträgeSparten.IDVaterRisiko)=0"
            ' Streams the rows ordered by system_ID. nextRecord reports a record, an error or the
            ' end.
            Dim stream As New ClassRecordStreamer(zugriffUser.actDbInterface, "Data_VerträgeSparten", filter, felder, "system_ID")
            anzahl = stream.count
            fortschritt.setCount(anzahl)
            Do
                record = Nothing
                Select Case stream.nextRecord(record)
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        count += 1
                        If Not fortschritt.update(count, "Risiko-Datensatz aus Datenbank löschen: " & count & "/" & anzahl) Then Exit Try
                        IDRisiko = nzStr(record.getValue("system_ID"))
                        ' Single quotes in the id are doubled for the SQL literal, e.g. a'b
                        ' becomes 'a''b'.
                        sql = "DELETE Data_VerträgeSparten WHERE system_ID='" & Replace(IDRisiko, "'", "''") & "'"
                        If Not zugriffUser.actDbInterface.execute(sql) Then Exit Try


                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Try

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do

                End Select
            Loop
            ' Pass 2 selects children whose parent is already in the recycle bin and loads the
            ' parent's deletion time alongside. It runs after pass 1, so orphans are already gone.
            felder = "system_ID,system_delete_at, (SELECT system_delete_at FROM Data_VerträgeSparten AS Väter WHERE Väter.system_ID=Data_VerträgeSparten.IDVaterRisiko) AS LöschDatumVater"
            filter = filterBasis & " AND NOT (SELECT system_delete_at FROM Data_VerträgeSparten AS Väter WHERE Väter.system_ID=Data_VerträgeSparten.IDVaterRisiko) IS NULL"
            stream = New ClassRecordStreamer(zugriffUser.actDbInterface, "Data_VerträgeSparten", filter, felder, "system_ID")
            anzahl = stream.count
            count = 0
            fortschritt.setCount(anzahl)
            Do
                record = Nothing
                Select Case stream.nextRecord(record)
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        count += 1
                        If Not fortschritt.update(count, "Risiko-Datensatz in Papierkorb legen: " & count & "/" & anzahl) Then Exit Try
                        ' The filter guarantees that the parent's date is not null, so CDate
                        ' always receives a value. The child gets exactly the parent's deletion
                        ' time.
                        vaterLöschDatum = CDate(record.getValue("LöschDatumVater"))
                        record.setValue("system_delete_at", vaterLöschDatum)
                        If Not zugriffUser.actDbInterface.update("Data_VerträgeSparten", "system_ID", record) Then Exit Try


                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Try

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do

                End Select
            Loop
            zugriffUser.doSetOption("Update\RisksMustBeDeleted", dbFeldTyp.typJaNein, False)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function kalenderListeAnpassen(zugriffUser As ClassDatenordnerZugriffServer) As Boolean
        Dim ergebnis As Boolean = False
        Dim getPropLand As String

        Try
            ' Known calendar-source values are replaced by a comma-separated list of one or two
            ' numbers, and two spellings share one case. Any other value, including one already
            ' converted, is written back unchanged, so a rerun changes nothing. An empty option is
            ' not written.
            getPropLand = nzStr(zugriffUser.doGetOption("Scheduler\showHolidaysFrom", dbFeldTyp.typText, ""))
            If getPropLand <> "" Then
                Select Case getPropLand
                    Case "http://www.ecoline-kalender.de/ics/baden-wuertemberg_gf.ics" : getPropLand = "1,20"
                    Case "http://www.ecoline-kalender.de/ics/bayern_gf.ics" : getPropLand = "2,21"
                    Case "http://www.ecoline-kalender.de/ics/berlin_gf.ics" : getPropLand = "3,22"
                    Case "http://www.ecoline-kalender.de/ics/brandenburg_gf.ics" : getPropLand = "4,23"
                    Case "http://www.ecoline-kalender.de/ics/bremen_gf.ics" : getPropLand = "5,24"
                    Case "http://www.ecoline-kalender.de/ics/hamburg_gf.ics" : getPropLand = "6,25"
                    Case "http://www.ecoline-kalender.de/ics/hessen_gf.ics" : getPropLand = "7,26"
                    Case "http://www.ecoline-kalender.de/ics/mecklenburg-vorpommern_gf.ics" : getPropLand = "8,27"
                    Case "http://www.ecoline-kalender.de/ics/niedersachsen_gf.ics" : getPropLand = "9,28"
                    Case "http://www.ecoline-kalender.de/ics/nordrhein-westfalen_gf.ics" : getPropLand = "10,29"
                    Case "http://www.ecoline-kalender.de/ics/rheinland-pfalz_gf.ics" : getPropLand = "11,30"
                    Case "http://www.ecoline-kalender.de/ics/saarland_gf.ics" : getPropLand = "12,31"
                    Case "http://www.ecoline-kalender.de/ics/sachsen_gf.ics" : getPropLand = "13,32"
                    Case "http://www.ecoline-kalender.de/ics/sachsen-anhalt_gf.ics" : getPropLand = "14,33"
                    Case "http://www.ecoline-kalender.de/ics/schleswig-holstein_gf.ics" : getPropLand = "15,34"
                    Case "http://www.ecoline-kalender.de/ics/thüringen_gf.ics", "http://www.ecoline-kalender.de/ics/thueringen_gf.ics" : getPropLand = "16,35"
                    Case "http://www.ecoline-kalender.de/ics/oesterreich.ics" : getPropLand = "17"
                    Case "http://www.ecoline-kalender.de/ics/schweiz.ics" : getPropLand = "18"
                End Select

                zugriffUser.doSetOption("Scheduler\showHolidaysFrom", dbFeldTyp.typText, getPropLand)
            End If
            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function


    'neue Felder eingefügt. Es wird eine update-File zur Verfügung gestellt, die die temporäre Tabelle mit den IDs und den neuen Provisiononsarten enthält
    Public Function provisionsArtenProdukteAnpassen(dbUser As ClassDatenbank, sourceOrdner As String, IDApplikation As String, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim tempOrdner As String = ""
        Try
            ' Extracts the update data into a temporary setup folder. tempOrdner then names that
            ' folder.
            If Not demoDatenLaden(Nothing, sourceOrdner, getTempSetupOrdner, IDApplikation, fortschritt, tempOrdner) Then Exit Try

            ' A missing data file ends the run with False before any product is changed.
            If Not existDatei(tempOrdner & "\Data_Produkte_-274622228.xml") Then Exit Try
            Dim ds As New DataSet
            ds.ReadXml(tempOrdner & "\Data_Produkte_-274622228.xml")
            If ds.Tables.Count = 0 Then Exit Try

            Dim table As DataTable = ds.Tables(0)
            ' Only rows that carry a value for provisionsArt are applied.
            Dim rows() As DataRow = table.Select("NOT provisionsArt IS NULL")
            Dim anzahl As Integer = rows.Count
            Dim provArt, count As Integer
            count = 0
            fortschritt.setCount(anzahl)
            Dim IDProdukt As String
            For Each row As DataRow In rows
                count += 1
                If Not fortschritt.update(count, "Provisions-Arten für Produkte einfügen: " & count & "/" & anzahl) Then Exit Try
                IDProdukt = nzStr(row("system_ID"))
                provArt = nzInt(row("provisionsArt"))

                Dim record As ClassDbRecord = Nothing
                If Not dbUser.loadRecord(record, "Data_Produkte", IDProdukt, "system_ID,system_last_change_info,system_last_change_IDUser,provisionsArt", "system_ID") Then Exit Try
                ' Products that are missing from the user database are skipped without error.
                If record IsNot Nothing Then
                    record.setValue("system_last_change_info", "Online-Update")
                    record.setValue("system_last_change_IDUser", Nothing)
                    record.setValue("provisionsArt", provArt)
                    If Not dbUser.update("Data_Produkte", "system_ID", record) Then Exit Try
                End If
            Next

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function


    'Sondersetzung für eine Firma innerhalb des Basissoftwarepakets
    Public Sub setOptionNeueProvision(dbInterfaceUser As ClassDatenbank, ByVal knr As String)
        ' Semicolon-delimited list with a delimiter at both ends, so wrapping knr in semicolons
        ' matches whole entries only. Without the delimiters, "621" would match inside "6162".
        Dim knrListe As String = ";0;6162;6265;7002;7526;9211;9811;9870;9871;10049;10285;10364;10555;10565;10582;10618;10799;11245;12680;12698;12849;15447;15982;16228;16594;17139;17194;17612;17728;17729;17854;17862;18081;18091;18280;18703;19040;19206;19240;A16115;A17842;A18207;A18229;A18892;"
        Try
            knr = ";" & knr & ";"
            ' The global option is switched to "nein" only for customer numbers that are not
            ' listed; listed numbers are left untouched. The comparison ignores case, which
            ' matters for the entries with a letter prefix.
            If InStr(knrListe, knr, vbTextCompare) = 0 Then
                ModulDatenbankUpdate.updateGlobalOption(dbInterfaceUser, "System\useNeueProvision", "nein")
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Sondersetzung für Österreich-Erweiterung Version 5
    Public Function insertÖsterreichVertragsFelder(dbInterfaceUser As ClassDatenbank) As Boolean
        Dim ergebnis As Boolean = False
        Try
            ' The calls run in order and the first failure stops the rest. Several later calls
            ' name a field that an earlier call inserted (e.g. "Aufsichtsfreier Vertrag" before
            ' "Versicherungssteuer frei"), so reordering them can break the chain.
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "AktionVom", "Beginn", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Änderungsdatum", "NettoJahresbeitragAlt", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Änderungsgrund 1", "Policendatum", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Änderungsgrund 2", "Inkassoart", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Änderungsgrund 3", "Versandart", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Aufsichtsfreier Vertrag", "Stornogrund", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Versicherungssteuer frei", "Aufsichtsfreier Vertrag", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Aufteilung Versicherungssteuer", "Versicherungssteuer frei", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "importBeitrag", "BeitragInclSt", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Kundennummer des Vermittlers", "IDVermittlerNr", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Kundennummer des Versicherers", "Änderungsgrund 1", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Mehrzweckfeld", "GesVersSumme", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Referenz-Versicherungsschein-Nr", "Vertragsstatus", Nothing, False, True) Then Exit Try
            If Not insertFormField(dbInterfaceUser, IDObjektVerträge, "Spezifikation der Referenz-Nr", "Mehrzweckfeld", Nothing, False, True) Then Exit Try

            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    Public Function kategorienAnlegen(dbInterfaceUser As ClassDatenbank, sourceOrdner As String, IDApplikation As String, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim count As Integer = 0
        Try
            ' The standard categories are inserted first. Free-text categories that match a
            ' standard category id are then found and left alone.
            If Not standardKategorienEinfügen(dbInterfaceUser, sourceOrdner, IDApplikation, fortschritt) Then Exit Try
            ' One row per distinct category text used in appointments.
            Dim sätzeList As ClassDbRecordList = dbInterfaceUser.loadRecords("Data_Termine", "NOT Kategorie IS NULL", "DISTINCT Kategorie")
            If sätzeList Is Nothing Then Exit Try
            Dim anzahl As Integer = sätzeList.Count
            fortschritt.setCount(anzahl)
            For Each record As ClassDbRecord In sätzeList
                Dim record1 As ClassDbRecord = Nothing
                Dim kategorie As String = nzStr(record.getValue("Kategorie"))
                count += 1
                If Not fortschritt.update(count, "Kategorien anlegen (" & count & "/" & anzahl & "): " & kategorie) Then Exit Try
                ' Categories are keyed by their text. An existing record is left unchanged, so a
                ' rerun only adds what is missing.
                If Not dbInterfaceUser.loadRecord(record1, "Data_TerminKategorien", kategorie, "*") Then Exit Try
                If record1 Is Nothing Then
                    'anlegen
                    record1 = New ClassDbRecord(True)
                    record1.setValue("system_ID", kategorie)
                    record1.setValue("system_idObject", IDObjektTerminKategorien)
                    record1.setValue("name", kategorie)
                    If Not dbInterfaceUser.update("Data_TerminKategorien", "system_ID", record1) Then Exit Try
                End If
            Next
            fortschritt.reset()
            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    'standard Kategorien anlegen
    Private Function standardKategorienEinfügen(dbInterfaceUser As ClassDatenbank, sourceOrdner As String, IDApplikation As String, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim tempOrdner As String = ""
        Try
            ' Uses the same update data extraction as the commission migration, then reads one
            ' fixed category file from it.
            If Not demoDatenLaden(Nothing, sourceOrdner, getTempSetupOrdner, IDApplikation, fortschritt, tempOrdner) Then Exit Try

            If Not existDatei(tempOrdner & "\Data_TerminKategorien_7711bfbd-ac5c-4ce3-960d-a021782799cc.xml") Then Exit Try
            If Not fortschritt.update(0, "Standard Termin-Kategorien einfügen ...") Then Exit Try
            Dim ds As New DataSet
            ds.ReadXml(tempOrdner & "\Data_TerminKategorien_7711bfbd-ac5c-4ce3-960d-a021782799cc.xml")
            If ds.Tables.Count = 0 Then Exit Try

            Dim table As DataTable = ds.Tables(0)
            Dim rows() As DataRow = table.Select
            Dim anzahl As Integer = rows.Count
            Dim count As Integer = 0
            fortschritt.setCount(anzahl)
            Dim IDKategorie As String
            For Each row As DataRow In rows
                count += 1
                If Not fortschritt.update(count, "Standard Kategorien einfügen: " & count & "/" & anzahl) Then Exit Try
                IDKategorie = nzStr(row("system_ID"))
                Dim kategorie = nzStr(row("name"))
                Dim farbe As Integer = nzInt(row("farbe"))

                Dim record As ClassDbRecord = Nothing
                ' Existence is checked by id, and existing categories keep their name and colour.
                If Not dbInterfaceUser.loadRecord(record, "Data_TerminKategorien", IDKategorie, "system_ID") Then Exit Try
                If record Is Nothing Then
                    record = New ClassDbRecord(True)
                    record.setValue("system_ID", IDKategorie)
                    record.setValue("system_idObject", IDObjektTerminKategorien)
                    record.setValue("name", kategorie)
                    record.setValue("farbe", farbe)
                    If Not dbInterfaceUser.update("Data_TerminKategorien", "system_ID", record) Then Exit Try
                End If
            Next

            fortschritt.reset()

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    Public Function jahresBruttobeitragAnpassen(db As ClassDatenbank, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim streamer As ClassRecordStreamer
        Dim record As ClassDbRecord = Nothing
        Dim count As Integer
        Try
            Dim felder As String = "system_ID,system_last_change_info,system_last_change_IDUser,BeitragInclSt,Zahlungsweise,NettoJahresbeitrag,SteuerProzent,BruttoJahresbeitrag"
            ' Only contracts with no annual gross premium yet, so processed rows drop out and a
            ' rerun resumes where it stopped.
            streamer = New ClassRecordStreamer(db, "Data_Verträge", "BruttoJahresbeitrag IS NULL", felder, "system_ID")
            If Not fortschritt.update(0, "Anzahl Verträge bestimmen") Then Exit Try
            Dim anzahl As Integer = streamer.count
            Dim recordEx As ClassDbRecordEx
            fortschritt.setCount(anzahl)
            Dim valueBeitrag As Double
            Dim typZW As typZahlungsweise
            Dim valueNetto, valueSteuer, valueBrutto As Double
            Do
                Select Case streamer.nextRecord(record)
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        count += 1
                        If Not fortschritt.update(count, "Jahresbruttobeitrag anpassen: " & count & "/" & anzahl) Then Exit Try
                        recordEx = New ClassDbRecordEx(record)
                        valueBeitrag = nzDbl(recordEx.getValue("BeitragInclSt"))
                        typZW = CType(nzInt(recordEx.getValue("Zahlungsweise")), typZahlungsweise)
                        valueNetto = nzDbl(recordEx.getValue("NettoJahresbeitrag"))
                        valueSteuer = nzDbl(recordEx.getValue("SteuerProzent"))

                        ' With a payment mode above 0, the premium including tax is multiplied by
                        ' the mode's numeric value: e.g. 50 with mode 12 gives 600. Otherwise the
                        ' net annual premium gets the tax percentage added: 1000 with 19 gives
                        ' 1190.
                        If typZW > 0 Then
                            valueBrutto = valueBeitrag * CInt(typZW)
                        Else
                            valueBrutto = valueNetto * (100 + valueSteuer) / 100
                        End If
                        recordEx.setValue("BruttoJahresbeitrag", valueBrutto)
                        recordEx.setValue("system_last_change_IDUser", Nothing)
                        If Not db.update("Data_Verträge", "system_ID", recordEx.getUpdateRecord("Online-Update")) Then Exit Try

                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Try

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do

                End Select
            Loop

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    Public Function dokumenteAlsGelesenMarkieren(db As ClassDatenbank, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim streamer As ClassRecordStreamer
        Dim record As ClassDbRecord = Nothing
        Dim count As Integer
        Try
            ' {Info1} and {Info2} in the message are filled from the extra arguments: the cutoff
            ' and a blank line. Answering No counts as success, so the update continues without
            ' this change.
            If aBMsgBoxX("Mit diesem Update werden alle Dokumente, die zuletzt vor dem {Info1} geändert wurden, als gelesen markiert. Je nach Anzahl der Dokumente kann das eine Weile dauern. Sollten Sie die Anpassung jetzt nicht durchführen, muss die Aktualisierung der Dokumente manuell durchgeführt werden.{Info2}Soll die Anpassung jetzt durchgeführt werden?", MessageBoxButton.YesNo, MessageBoxResult.Yes, , "01.10.2015", vbNewLine & vbNewLine) = MessageBoxResult.No Then
                ergebnis = True
                Exit Try
            End If
            Dim felder As String = "system_ID,system_last_change_IDUser,system_last_change_info,gelesen"
            ' Unread documents last changed on or before the same cutoff shown in the message.
            ' Marked documents no longer match gelesen=0.
            streamer = New ClassRecordStreamer(db, "Data_Dokumente", "system_last_change_at<='01.10.2015' AND gelesen=0", felder, "system_ID")
            If Not fortschritt.update(0, "Anzahl Dokumente bestimmen") Then Exit Try
            Dim anzahl As Integer = streamer.count
            Dim recordEx As ClassDbRecordEx
            fortschritt.setCount(anzahl)
            Do
                Select Case streamer.nextRecord(record)
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        count += 1
                        If Not fortschritt.update(count, "Dokumente anpassen: " & count & "/" & anzahl) Then Exit Try
                        recordEx = New ClassDbRecordEx(record)
                        recordEx.setValue("gelesen", True)
                        recordEx.setValue("system_last_change_IDUser", Nothing)
                        If Not db.update("Data_Dokumente", "system_ID", recordEx.getUpdateRecord("Online-Update")) Then Exit Try

                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Try

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do

                End Select
            Loop
            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function

    ''' <summary>
    ''' Removes one fixed executable from the program folder if present. Errors are shown but not
    ''' passed on.
    ''' </summary>
    Public Sub teamviewerDateiLöschen(programmOrdner As String)
        Try
            Dim pfadDatei As String = programmOrdner & "\TeamViewerQS_de-idcsh348mm.exe"
            If existDatei(pfadDatei) Then
                deleteFile(pfadDatei, True)
            End If
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Friend Function benutzerAnpassen(db As ClassDatenbank, fortschritt As ClassFortschritt) As Boolean
        Dim ergebnis As Boolean = False
        Dim filter As String
        Dim benutzerList As ClassDbRecordList
        Dim anzahl, count As Integer
        Dim filterOption As optionUserFilter = optionUserFilter.filter
        Dim maListe As String = ""
        Dim showRecordsWithoutUser As Boolean = False
        Dim maListeGruppe As String
        Dim filterOptionGruppe As optionUserFilter
        Dim showRecordsWithoutGruppe As Boolean
        Dim IDGruppe As String
        count = 0

        Try
            If Not fortschritt.update(0, "Standard-Gruppen einfügen ...") Then Exit Try
            ' The four base groups must exist before entries are reparented to them below.
            If Not ModulDatenordnerBenutzerEx.insertStandardGruppen(db) Then Exit Try

            If Not fortschritt.update(0, "Benutzer/Gruppen laden ...") Then Exit Try
            ' The base groups themselves are excluded. Entries whose parent is a base group are
            ' skipped in the loop and not written.
            filter = "NOT system_ID IN ('standard','admins','users','kundenportal')"
            benutzerList = db.loadRecords("Users_Groups", filter, "*")
            If benutzerList Is Nothing Then Exit Try

            anzahl = benutzerList.Count
            fortschritt.setCount(anzahl)
            Dim recordEx As ClassDbRecordEx
            For Each benutzerRecord As ClassDbRecord In benutzerList
                count += 1
                If Not fortschritt.update(count, "Benutzer/Gruppen anpassen: " & count & "/" & anzahl) Then Exit Try
                IDGruppe = nzStr(benutzerRecord.getValue("idparent_user_group"))
                Dim IDBenutzer As String = nzStr(benutzerRecord.getValue("system_ID"))
                Select Case IDGruppe
                    Case "standard", "admins", "users", "kundenportal"
                        'das sind Grundgruppen. Hier ist nichts zu machen
                    Case Else
                        ' Resolves the parent's restriction into the three ByRef variables. They
                        ' are only used in the admin branch.
                        If Not getBenutzerfilterGruppe(db, IDGruppe, maListeGruppe, filterOptionGruppe, showRecordsWithoutGruppe) Then Exit Try

                        Dim maGeschützt As Boolean = nzBool(benutzerRecord.getValue("showRecordsWithoutUser"))
                        Dim userList As String = nzStr(benutzerRecord.getValue("user_list"))
                        filterOption = CInt(benutzerRecord.getValue("optionFilter"))
                        ' An unset filter option is derived: a user list means filter, no parent
                        ' means noFilter, otherwise the entry inherits from its group.
                        If filterOption = optionUserFilter.keineAngabe Then
                            If userList <> "" Then
                                filterOption = optionUserFilter.filter
                            ElseIf IDGruppe = "" Then
                                filterOption = optionUserFilter.noFilter
                            Else
                                filterOption = optionUserFilter.groupFilter
                            End If
                        End If

                        ' Entries of the group object type are moved under "users".
                        If nzStr(benutzerRecord.getValue("system_idObject")) = IDObjektGruppen Then 'kundenportal untergebenen bei normalen Gruppen
                            benutzerRecord.setValue("idparent_user_group", "users")

                        Else
                            If nzBool(benutzerRecord.getValue("is_admin")) Then
                                benutzerRecord.setValue("idparent_user_group", "admins")
                                ' An admin who inherited a group's restriction takes over that
                                ' group's list before leaving the group. For example, if parent G
                                ' has list "a,b" and no option set, G resolves to filter, and the
                                ' admin gets "a,b", filter and parent "admins".
                                If IDGruppe <> "" And filterOption = optionUserFilter.groupFilter Then
                                    'dann Einschränkungen der Benutzer übernehmen
                                    benutzerRecord.setValue("user_list", maListeGruppe)
                                    benutzerRecord.setValue("optionFilter", filterOptionGruppe)
                                    benutzerRecord.setValue("showRecordsWithoutUser", showRecordsWithoutGruppe)
                                End If
                            Else
                                ' Non-admins without a parent move under "users". Those in a
                                ' subgroup keep their parent and their own settings.
                                If IDGruppe = "" Then
                                    benutzerRecord.setValue("idparent_user_group", "users")
                                Else
                                    'bei Untergruppen gibts jetzt keine Einschränkung mehr
                                End If
                            End If
                        End If

                        If Not db.update("users_groups", "system_ID", benutzerRecord) Then Exit Try
                End Select

            Next

            ergebnis = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ergebnis
    End Function


    ''' <summary>
    ''' Reads a parent group's user list, filter option and showRecordsWithoutUser flag into the
    ''' ByRef arguments. An empty id returns True with noFilter and an empty list, leaving the flag
    ''' as the caller passed it. A missing parent gives noFilter, an empty list and False. An unset
    ''' option becomes filter when a list exists and noFilter otherwise; unlike for users, it never
    ''' becomes groupFilter.
    ''' </summary>
    Private Function getBenutzerfilterGruppe(db As ClassDatenbank, ByVal IDGruppe As String, ByRef maListeGruppe As String, ByRef filterOptionGruppe As optionUserFilter, ByRef showRecordsWithoutUserGruppe As Boolean) As Boolean
        Dim ergebnis As Boolean = False
        Dim parentGruppeRecord As ClassDbRecord = Nothing
        Try
            maListeGruppe = "" : filterOptionGruppe = optionUserFilter.noFilter
            If IDGruppe = "" Then ergebnis = True : Exit Try

            If Not db.loadRecord(parentGruppeRecord, "users_groups", IDGruppe, "user_list,optionFilter,showRecordsWithoutUser") Then Exit Try
            If parentGruppeRecord Is Nothing Then
                filterOptionGruppe = optionUserFilter.noFilter
                maListeGruppe = ""
                showRecordsWithoutUserGruppe = False
            Else
                filterOptionGruppe = parentGruppeRecord.getValue("optionFilter")
                maListeGruppe = nzStr(parentGruppeRecord.getValue("user_list"))
                showRecordsWithoutUserGruppe = nzBool(parentGruppeRecord.getValue("showRecordsWithoutUser"))
                If filterOptionGruppe = optionUserFilter.keineAngabe Then
                    If maListeGruppe <> "" Then
                        filterOptionGruppe = optionUserFilter.filter
                    Else
                        filterOptionGruppe = optionUserFilter.noFilter
                    End If
                End If
            End If

            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function
End Module
