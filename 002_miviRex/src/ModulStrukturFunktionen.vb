' Maintains the semicolon-separated field order strings in the form_order and list_order columns
' of Objects records, and compares table structure between two MSSQL databases. Each insert,
' remove and rename function loads one record and splits its order string with listeToCollection
' into a keyed Collection. It then edits that Collection, joins it back with collectionToListe and
' writes it through update. With inklAbleitungen it then loads the records whose basicIDObject is
' the given ID within getVersionsSelektion() and calls itself on each, so chains of derived
' objects are followed to any depth. felderInAlleFormularSortierungenEinfügen drives
' insertFormField over many objects, syncDatenbankStruktur hands each source table to
' ClassTabelleStrukturUpdate, and getSQLTypName turns a type number and length into SQL type text;
' exceptions go to showError and give False.
Imports elteTra.ModulMeldung
Imports elteTra.ModulSonstiges
Imports elteTra.ModulDatentypenSystem
Imports elteTra
Imports elteTra.ModulDatentypen

Public Module ModulStrukturFunktionen

    ''' <summary>
    ''' Inserts every name in felder into the form order of each selected object, stamping the
    ''' change text "Online-Update" and not descending into derived objects. The anchors are handed
    ''' unchanged to each call, and insertFormField takes them ByVal, so an anchor missing in one
    ''' object does not affect the next. Several fields placed after the same anchor each land
    ''' directly after it, so the batch appears reversed: order "a;b" with felder {x, y} after "a"
    ''' gives "a;x;b", then "a;y;x;b".
    ''' </summary>
    Public Function felderInAlleFormularSortierungenEinfügen(dbUser As ClassDatenbank, felder() As String, einfügenNachFeld As Object, einfügenVorFeld As Object, fortschritt As ClassFortschritt) As Boolean
        Dim result As Boolean = False
        Dim sql As String
        Dim objs As ClassDbRecordList
        Dim dbRecord As ClassDbRecord
        Dim IDObjekt As String
        Dim feld As String
        Dim i As Integer = 0

        Try

            ' Selects records flagged as groups plus those whose idmain_group equals their own
            ' system_ID. Only the ID and name are loaded, ordered by name.
            sql = "is_group=1 or idmain_group=system_ID"
            objs = dbUser.loadRecords("Objects", sql, "system_ID,name", "name")
            If objs Is Nothing Then Exit Try

            ' fortschritt is optional in this function; every use of it is guarded against
            ' Nothing.
            If Not fortschritt Is Nothing Then
                fortschritt.setCount(objs.Count)
            End If

            For Each dbRecord In objs
                IDObjekt = nzStr(dbRecord.getValue("system_ID"))
                Dim name As String = nzStr(dbRecord.getValue("name"))
                i += 1
                If Not fortschritt Is Nothing Then fortschritt.update(i, "Felder einfügen (" & name & "): " & i & "/" & objs.Count)

                For Each feld In felder
                    ' A failing insert ends the whole run at once with False, leaving objects
                    ' handled earlier already written and skipping the progress reset.
                    If Not insertFormField(dbUser, IDObjekt, feld, einfügenNachFeld, einfügenVorFeld, False, True, "Online-Update") Then Exit Try
                Next
            Next

            If Not fortschritt Is Nothing Then fortschritt.reset()

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Adds feld to one object's form_order, placing it before einfügenVorFeld or after
    ''' einfügenNachFeld. Nothing changes if feld is already there or the stored order is empty.
    ''' Returns False only on a failed load, a failed derived-object query or an exception. An
    ''' absent record, an existing field, or a derived object that fails still gives True, since the
    ''' recursive results are not checked.
    ''' </summary>
    Public Function insertFormField(dbUser As ClassDatenbank, IDObjekt As String, feld As String, einfügenNachFeld As Object, einfügenVorFeld As Object,
        Optional inklAbleitungen As Boolean = False, Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String
        Dim sql As String

        Try


            objAttributes = "system_ID,form_order,system_last_change_IDUser,system_last_change_info"
            If Not dbUser.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                ' The stored text is split at ";". Contains, Add and Remove below work on
                ' Collection keys, which the Visual Basic Collection compares without regard to
                ' case.
                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("form_order")), ";")
                If neueSortierung.Count > 0 AndAlso Not neueSortierung.Contains(feld) Then

                    ' An anchor that is not in this order is set to Nothing, so Collection.Add
                    ' appends the field at the end instead of failing on an unknown key. Passing
                    ' both anchors at once makes Collection.Add throw, which ends in the Catch
                    ' with False.
                    If Not einfügenVorFeld Is Nothing AndAlso Not neueSortierung.Contains(nzStr(einfügenVorFeld)) Then einfügenVorFeld = Nothing
                    If Not einfügenNachFeld Is Nothing AndAlso Not neueSortierung.Contains(nzStr(einfügenNachFeld)) Then einfügenNachFeld = Nothing

                    ' Example: order "a;b;c" with feld "x" and einfügenNachFeld "b" gives
                    ' "a;b;x;c"; with no anchor it gives "a;b;c;x".
                    neueSortierung.Add(feld, feld, einfügenVorFeld, einfügenNachFeld)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("form_order", neueSortierungString)
                    ' The last-change user is cleared to Nothing and protokollInfo is stored as
                    ' the change text.
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    ' The result of update is not checked, so a write that reports failure still
                    ' leads to True.
                    dbUser.update("Objects", "system_ID", dbRecord)

                End If

                ' Derived objects are visited whether or not this record changed, so they still
                ' receive the field when the base already had it.
                If inklAbleitungen Then
                    sql = "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion()
                    dbRecords = dbUser.loadRecords("Objects", sql, "system_ID,form_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        ' Each call passes inklAbleitungen True, so derivations of derivations are
                        ' reached too; the result of each call is ignored.
                        insertFormField(dbUser, IDObjektAbgeleitet, feld, einfügenNachFeld, einfügenVorFeld, True, setChangeInfo, protokollInfo)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Removes feld from one object's form_order when present, then does the same for every derived
    ''' object if asked. A field absent from the order, or an empty order, leaves the record
    ''' untouched and still returns True.
    ''' </summary>
    Public Function removeFormField(dbInterface As ClassDatenbank, IDObjekt As String, feld As String, Optional inklAbleitungen As Boolean = False,
        Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String

        Try

            objAttributes = "system_ID,form_order,system_last_change_IDUser,system_last_change_info"
            If Not dbInterface.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("form_order")), ";")
                If neueSortierung.Count > 0 AndAlso neueSortierung.Contains(feld) Then

                    ' Removal is by key; example: "a;b;c" without "b" gives "a;c".
                    neueSortierung.Remove(feld)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("form_order", neueSortierungString)
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    dbInterface.update("Objects", "system_ID", dbRecord)

                End If

                If inklAbleitungen Then

                    dbRecords = dbInterface.loadRecords("Objects", "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion, "system_ID,form_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        ' Only inklAbleitungen is passed on, so derived objects are changed
                        ' without change info, whatever setChangeInfo is here.
                        removeFormField(dbInterface, IDObjektAbgeleitet, feld, True)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Replaces alterFeldName with neuerFeldName at the same position in form_order, here and
    ''' optionally in derived objects. If neuerFeldName is already a key in the order,
    ''' Collection.Add throws and the function returns False without writing.
    ''' </summary>
    Public Function renameFormField(dbInterface As ClassDatenbank, IDObjekt As String, alterFeldName As String, neuerFeldName As String,
        Optional inklAbleitungen As Boolean = False, Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String
        Dim sql As String

        Try

            objAttributes = "system_ID,form_order,system_last_change_IDUser,system_last_change_info"
            If Not dbInterface.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("form_order")), ";")
                If neueSortierung.Count > 0 AndAlso neueSortierung.Contains(alterFeldName) Then

                    ' Order matters: the new name is inserted while the old key still serves as
                    ' its Before anchor, and only then is the old key removed. Example: renaming
                    ' "b" to "z" in "a;b;c" gives "a;z;b;c", then "a;z;c".
                    neueSortierung.Add(neuerFeldName, neuerFeldName, alterFeldName)
                    neueSortierung.Remove(alterFeldName)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("form_order", neueSortierungString)
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    dbInterface.update("Objects", "system_ID", dbRecord)

                End If

                If inklAbleitungen Then
                    sql = "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion()
                    dbRecords = dbInterface.loadRecords("Objects", sql, "system_ID,form_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        ' Change info is not passed down; derived objects are renamed with the
                        ' default arguments.
                        renameFormField(dbInterface, IDObjektAbgeleitet, alterFeldName, neuerFeldName, True)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function



    ''' <summary>
    ''' Applies the same rename procedure as renameFormField to list_order instead of form_order,
    ''' here and optionally in derived objects.
    ''' </summary>
    Public Function renameListField(dbInterface As ClassDatenbank, IDObjekt As String, alterFeldName As String, neuerFeldName As String,
        Optional inklAbleitungen As Boolean = False, Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String
        Dim sql As String

        Try

            objAttributes = "system_ID,list_order,system_last_change_IDUser,system_last_change_info"
            If Not dbInterface.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("list_order")), ";")
                If neueSortierung.Count > 0 AndAlso neueSortierung.Contains(alterFeldName) Then

                    ' The new name goes in before the old one while the old key still exists, then
                    ' the old key is removed, keeping the position.
                    neueSortierung.Add(neuerFeldName, neuerFeldName, alterFeldName)
                    neueSortierung.Remove(alterFeldName)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("list_order", neueSortierungString)
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    dbInterface.update("Objects", "system_ID", dbRecord)


                End If

                If inklAbleitungen Then
                    sql = "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion()
                    ' Only system_ID is used from these records, because each recursive call
                    ' reloads list_order itself.
                    dbRecords = dbInterface.loadRecords("Objects", sql, "system_ID,form_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        renameListField(dbInterface, IDObjektAbgeleitet, alterFeldName, neuerFeldName, True)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Adds feld to list_order as insertFormField does for form_order, but the anchors go to
    ''' Collection.Add as given, without first checking that they exist in this order.
    ''' </summary>
    Public Function insertListField(dbInterface As ClassDatenbank, IDObjekt As String, feld As String, einfügenNachFeld As Object, einfügenVorfeld As Object,
        Optional inklAbleitungen As Boolean = False, Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String
        Dim sql As String

        Try

            objAttributes = "system_ID,list_order,system_last_change_IDUser,system_last_change_info"
            If Not dbInterface.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("list_order")), ";")
                If neueSortierung.Count > 0 AndAlso Not neueSortierung.Contains(feld) Then

                    ' An anchor of Nothing appends at the end. An anchor that is not a key in the
                    ' collection makes Add throw, which ends in the Catch with False.
                    neueSortierung.Add(feld, feld, einfügenVorfeld, einfügenNachFeld)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("list_order", neueSortierungString)
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    dbInterface.update("Objects", "system_ID", dbRecord)

                End If

                If inklAbleitungen Then
                    sql = "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion()
                    dbRecords = dbInterface.loadRecords("Objects", sql, "system_ID,list_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        ' setChangeInfo and protokollInfo are not passed on, so derived objects
                        ' get no change info.
                        insertListField(dbInterface, IDObjektAbgeleitet, feld, einfügenNachFeld, einfügenVorfeld, True)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Removes feld from list_order here and optionally in derived objects, in the same way
    ''' removeFormField does for form_order.
    ''' </summary>
    Public Function removeListField(dbInterface As ClassDatenbank, IDObjekt As String, feld As String, Optional inklAbleitungen As Boolean = False,
        Optional setChangeInfo As Boolean = False, Optional protokollInfo As String = "") As Boolean
        Dim result As Boolean = False
        Dim objAttributes As String
        Dim dbRecord As ClassDbRecord = Nothing
        Dim dbRecords As ClassDbRecordList
        Dim abgeleitetDbRecord As ClassDbRecord
        Dim neueSortierung As Collection = New Collection
        Dim neueSortierungString As String
        Dim IDObjektAbgeleitet As String
        Dim sql As String

        Try

            objAttributes = "system_ID,list_order,system_last_change_IDUser,system_last_change_info"
            If Not dbInterface.loadRecord(dbRecord, "Objects", IDObjekt, objAttributes, "system_ID") Then Exit Try
            If Not dbRecord Is Nothing Then

                neueSortierung = listeToCollection(nzStr(dbRecord.getValue("list_order")), ";")
                If neueSortierung.Count > 0 AndAlso neueSortierung.Contains(feld) Then

                    neueSortierung.Remove(feld)
                    neueSortierungString = collectionToListe(neueSortierung, ";")

                    dbRecord.setValue("list_order", neueSortierungString)
                    If setChangeInfo Then
                        dbRecord.setValue("system_last_change_IDUser", Nothing)
                        dbRecord.setValue("system_last_change_info", protokollInfo)
                    End If

                    dbInterface.update("Objects", "system_ID", dbRecord)

                End If

                If inklAbleitungen Then
                    sql = "basicIDObject='" & IDObjekt & "' AND " & getVersionsSelektion()
                    dbRecords = dbInterface.loadRecords("Objects", sql, "system_ID,list_order")
                    If dbRecords Is Nothing Then Exit Try
                    For Each abgeleitetDbRecord In dbRecords
                        IDObjektAbgeleitet = nzStr(abgeleitetDbRecord.getValue("system_ID"))
                        ' Only inklAbleitungen is passed on, so derived objects are changed
                        ' without change info.
                        removeListField(dbInterface, IDObjektAbgeleitet, feld, True)
                    Next
                End If

            End If

            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Walks every table of the source database in name order and runs
    ''' ClassTabelleStrukturUpdate.updateStruktur for each, with both databases and the sys.tables
    ''' record. Unlike felderInAlleFormularSortierungenEinfügen, this function requires fortschritt,
    ''' as it is used without a Nothing check.
    ''' </summary>
    Public Function syncDatenbankStruktur(dbVon As ClassMSSQLDatenbank, dbVonName As String,
        dbNach As ClassMSSQLDatenbank, dbNachName As String,
        fortschritt As ClassFortschritt
        ) As Boolean
        Dim result As Boolean = False
        Dim dbRecords As ClassDbRecordList
        Dim tabelle As ClassDbRecord
        Dim sql As String
        Dim attribute As String
        Dim filter As String
        Dim anz As Integer
        Dim j As Integer = 0

        Try

            sql = "sys.tables"
            ' These two named system tables are left out of the comparison.
            filter = "NOT name in ('dtproperties','sysdiagrams')"
            attribute = "*"
            dbRecords = dbVon.loadRecords(sql, filter, attribute, "name")
            If dbRecords Is Nothing Then Exit Try

            anz = dbRecords.Count
            fortschritt.setCount(anz)

            For Each tabelle In dbRecords

                j = j + 1
                ' A False from update ends the loop early, and the function then returns False.
                If Not fortschritt.update(j, "Tabellen vergleichen (" & j & "/" & anz & "): " & nzStr(tabelle.getValue("name"))) Then Exit Try

                '''''''''''''''''''''''''''''Felder vergleichen'''''''''''''''''''''''''''''''''''''''''

                With New ClassTabelleStrukturUpdate(dbVon, dbNach, tabelle)
                    ' A new ClassTabelleStrukturUpdate is built for each table; the first False
                    ' from updateStruktur stops the remaining tables.
                    If Not .updateStruktur Then Exit Try
                End With

            Next


            result = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds a SQL type name from a type number and a length. Only varbinary and nvarchar use
    ''' feldLänge, where -1 gives "(max)". Example: the nvarchar case with 50 gives "nvarchar(50)",
    ''' and 165 with -1 gives "varbinary(max)"; numbers not listed give an empty string.
    ''' </summary>
    Public Function getSQLTypName(typ As Integer, feldLänge As Integer) As String
        Dim result As String = ""

        Try

            Select Case typ
                Case 52
                    result = "smallint"
                Case 56
                    result = "int"
                Case GlobalsE.SystemtypenE.SystemtypDatetime
                    result = "datetime"
                Case 62
                    result = "float"
                Case GlobalsE.SystemtypenE.SystemtypBit
                    result = "bit"
                Case 165
                    result = "varbinary"
                    ' Only -1 maps to "(max)"; any other value, including 0, is written as the
                    ' length.
                    If feldLänge = -1 Then
                        result = result & "(max)"
                    Else
                        result = result & "(" & feldLänge & ")"
                    End If

                Case GlobalsE.SystemtypenE.SystemtypNVarchar
                    result = "nvarchar"
                    If feldLänge = -1 Then
                        result = result & "(max)"
                    Else
                        result = result & "(" & feldLänge & ")"
                    End If

                Case 241
                    result = "xml"
            End Select

        Catch ex As Exception
            showError(ex)
        End Try
        Return result

    End Function

End Module
