' Wraps one stored object instance, meaning a database record together with its object definition,
' and is the layer through which values are read and written, editing is locked, changes are
' saved, records are soft-deleted or restored, formula fields are recomputed and the change
' history is built. Reads go from getValue or getText through updateDaten, which fills missing
' fields from the database (felderNachladen runs on a worker thread) before actRecord is read.
' Writes go through setValue into actRecord and raise valueChanged. The usual edit cycle is
' beginEdit (takes the lock), setValue calls, update (saves through the application and clears the
' change list), then endEdit (releases the lock). Option Compare Text makes every = and <> string
' comparison, Select Case on strings and InStr in this file case-insensitive.
Option Compare Text

Imports elteTra
Imports System.Windows

Public Class ClassObjektRecord

    ''' <summary>
    ''' Holders of the object subscribe to these events. recordNewEditStatus comes from beginEdit
    ''' and endEdit, recordReload from reload, recordInsertx and recordChanged from update, and
    ''' recordNeuVerworfen only from raiseRecordNeuVerworfen.
    ''' </summary>
    Public Event recordNewEditStatus()
    Public Event recordReload()
    Public Event recordNeuVerworfen()
    ''' <summary>
    ''' A handler that sets abbruch to True makes update return False before the change, rights or
    ''' mandatory-field checks run.
    ''' </summary>
    Public Event recordBeforeUpdate(ByRef abbruch As Boolean)
    Public Event recordInsertx()
    ''' <summary>
    ''' The flag is True when the saved changes include system_delete_at, which is what delete and
    ''' restore write.
    ''' </summary>
    Public Event recordChanged(flagDeleteRestore As Boolean)
    ''' <summary>
    ''' Raised after every successful setValue, including the calls made for query defaults, auto
    ''' values, standard formulas and formula recalculation.
    ''' </summary>
    Public Event valueChanged(eigenschaft As ClassObjektEigenschaft)


    Public actApplikation As ClassApplikation

    Public actDefinition As ClassObjektDefinition    'aktuelle Objekt-Def.
    Public actIDInstanz As String                    'aktuelle Instanz-ID

    ''' <summary>
    ''' The wrapper holds the change tracking (actChangeFields, resetChanges, getUpdateRecord). The
    ''' inner ClassDbRecord at actRecord.actRecord holds the field values that updateDaten and
    ''' felderNachladen check and extend.
    ''' </summary>
    Public actRecord As ClassDbRecordEx           'das aktuelle ClassDbRecord

    ''' <summary>
    ''' While this is True, updateDaten skips the per-field existence check and setRecordEx ignores
    ''' incoming records. felderNachladen and reload set it, and reset clears it.
    ''' </summary>
    Public actIstVollständigGeladen As Boolean = False   'wird beim Laden des Datensatzes gesetzt oder gelöscht

    ''' <summary>
    ''' Filled once by getVater and then returned as is. reset does not clear it.
    ''' </summary>
    Private actVater As ClassObjektRecord = Nothing 'falls vorhanden: Vater-Zeile
    ''' <summary>
    ''' Keyed "IDHauptGruppe/instanceID" as built in getObjektZeile. It is created lazily there, and
    ''' reset resets every entry and then drops the collection.
    ''' </summary>
    Private actObjektZeilen As Collection = Nothing 'alle abhängigen Objektzeilen (zugehörig zu Objekt-Typen ohne Mehrfachinstanz pro Eltern-Objekt)
    ''' <summary>
    ''' Only beginEdit and endEdit change this value.
    ''' </summary>
    Private actEditStatus As ModulObjTypConst.typEditStatus = Nothing '0=nicht Edit, 1=Edit schon aktiv (geladen), 2=Auto init Edit, 3=Edit nicht erlaubt (bereits mit anderem aktiv)
    Public actLockInfo As String = "" 'falls vorhanden Lock-Infos
    Public actIgnoreEndEdit As Boolean = False 'falls true niemals bei Update Unlock aufrufen

    'Temp
    Public actData As Object = Nothing

    ''' <summary>
    ''' Raised for the whole of updateDaten and cleared in its Finally, so a setRecordEx call
    ''' arriving during a field load is ignored instead of swapping actRecord in mid-load.
    ''' </summary>
    Private actFlagGetRecord As Boolean = False 'falls true wird evt. gerade ein getRecord gemacht

    ''' <summary>
    ''' Lock object for felderNachladen only. It must differ from Me: updateDaten holds SyncLock Me
    ''' while it joins the worker thread, so a worker locking Me would wait for the caller, and the
    ''' caller would wait for the worker forever.
    ''' </summary>
    Private actUpdateDaten As Object = New Object


    ''' <summary>
    ''' Exists only while recalcFormeln runs. It maps actGebundenAn to one ClassObjektFeldFormel per
    ''' field that has a formula to evaluate.
    ''' </summary>
    Private actFormelFelder As Collection


    ''' <summary>
    ''' Leaves actApplikation, actDefinition and actRecord unset, and most methods dereference them,
    ''' so they have to be assigned before use.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Works in two modes. An empty IDInstanz creates a new instance: a GUID is generated and a new
    ''' ClassDbRecord is seeded with system_ID and system_idObject, and passing a record in that
    ''' mode is rejected. A non-empty IDInstanz needs an existing, non-new record. On rejection the
    ''' constructor returns early, so the object exists but its fields stay unset.
    ''' </summary>
    Public Sub New(applikation As ClassApplikation, def As ClassObjektDefinition, IDInstanz As String, Optional record As ClassDbRecord = Nothing)

        Try

            '02.05.2018
            If IDInstanz = "" Then
                'Instanz-ID muss neu erzeugt werden!
                If Not (record Is Nothing) Then
                    ' The early Return leaves actRecord, actApplikation and actDefinition as
                    ' Nothing.
                    aBMsgBox("Erwarte keinen Datensatz")
                    Return
                End If

                IDInstanz = newGUID()

                record = New ClassDbRecord(True)
                record.setValueEx("system_ID", IDInstanz)
                record.setValueEx("system_idObject", def.actIDObjekt)
            Else
                If record Is Nothing OrElse record.actIstNeu Then
                    aBMsgBox("Erwarte Datensatz")
                    Return
                End If
            End If



            ' The record is wrapped first. actIDInstanz is set last, only after the record has
            ' been built new or taken from the database.
            actRecord = New ClassDbRecordEx(record)

            actApplikation = applikation
            actDefinition = def
            'Erst nach Belegung mit NEU oder aus DB
            actIDInstanz = IDInstanz

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The copy is built through the constructor with an empty ID, so it is a new record with its
    ''' own GUID. Every non-relation default property is copied through getValue, which loads
    ''' missing fields from the source first. System identity and audit fields are not copied. If an
    ''' error occurs, the partly filled copy is still returned.
    ''' </summary>
    Public Function kopie(Optional ByVal neueID As String = "") As ClassObjektRecord
        Dim erg As ClassObjektRecord = Nothing

        Dim felderColl As Collection
        Dim element As ClassObjektEigenschaft


        Try

            erg = New ClassObjektRecord(actApplikation, actDefinition, "")
            ' neueID replaces the GUID the constructor generated, both in actIDInstanz and in the
            ' system_ID field. system_idObject keeps the definition's ID that the constructor set.
            If neueID <> "" Then
                erg.actIDInstanz = neueID
                erg.setValue("system_ID", neueID)
            End If


            felderColl = actDefinition.getDefaultEigenschaften

            For Each element In felderColl

                ' Relation properties are skipped here, as they are in felderNachladen and
                ' insertFormelFelder; their data is read through getRelationObjektRecordset.
                If element.actTyp <> eigenschaftTyp.Relation Then

                    ' The empty cases exclude the identity and audit fields, so the copy keeps its
                    ' own ID and object type and gets fresh creation and change stamps when it is
                    ' saved.
                    Select Case element.actGebundenAn
                        Case "system_ID" '02.01.2018
                        Case "system_idObject" '02.01.2018
                        Case "system_created_at"
                        Case "system_created_iduser"
                        Case "system_last_change_IDUser"
                        Case "system_last_change_info"
                        Case "system_last_change_at"

                        Case Else
                            erg.setValue(element.actGebundenAn, getValue(element))
                    End Select

                End If

            Next

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Lets a caller hand in an already loaded record. The record is dropped while a field load is
    ''' running and once this instance is fully loaded, so a complete record is never replaced by a
    ''' possibly partial one.
    ''' </summary>
    Public Sub setRecordEx(record As ClassDbRecordEx)

        Try

            If actFlagGetRecord Then Return

            ' The empty branch is intentional: when already fully loaded, the incoming record is
            ' discarded.
            If actIstVollständigGeladen Then
                'Hier könnte noch ein Merge durchgeführt werden, aktuell geht aber wohl nichts verloren; auch reicht es, dass ein Feld aus der Def nicht geladen ist um getORsetRecord zu setzen, deswegen oben prüfen und dann einfach reinsetzen
            Else

                actRecord = record

            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>holt die Daten nach</summary>
    Private Function updateDaten(eigenschaft As ClassObjektEigenschaft) As Boolean

        ' Makes sure the field behind eigenschaft is in actRecord before it is read. If the record
        ' is fully loaded or the field exists, nothing happens. For a new record an empty field is
        ' added. Otherwise every missing default field is loaded at once. getValue and getText
        ' only read when this returns True.
        Dim flagSuccess As Boolean = False

        ' Set before taking the lock, so setRecordEx backs off even while this call waits for the
        ' lock.
        actFlagGetRecord = True

        Try

            ' reload, reset and getObjektZeile lock the same object, so a field load never
            ' interleaves with a reload or reset of this instance.
            SyncLock Me

                'Feld schon da?
                If actIstVollständigGeladen OrElse actRecord.actRecord.existFeld(eigenschaft.actGebundenAn) Then
                    flagSuccess = True

                Else

                    ' A new record has no database row, so the field is created with the initial
                    ' value for its user data type. Later reads then find it without going to the
                    ' database.
                    If actRecord.istNeu Then
                        'Feld nachladen bei neuem Datensatz unnötig
                        Dim feld As New ClassDbFeld(eigenschaft.actGebundenAn, initData(eigenschaft.actDatentypUser))
                        actRecord.actRecord.add(feld)

                    Else
                        'Feld nachladen

                        Dim thread As New System.Threading.Thread(AddressOf felderNachladen)
                        thread.Start()
                        thread.Join()

                    End If


                End If

            End SyncLock

            ' A load that found no row still counts as success; the read that follows gets
            ' whatever actRecord then holds.
            flagSuccess = True

        Catch ex As Exception
            showError(ex)

        Finally

            actFlagGetRecord = False

        End Try

        Return flagSuccess
    End Function

    ''' <summary>
    ''' Loads every non-relation default field that actRecord lacks, in one query by system_ID that
    ''' includes soft-deleted rows, and merges the result into actRecord. Example: default
    ''' properties Name, Ort and a relation Kinder, with only Name present, give changeFields "Ort".
    ''' The instance is marked fully loaded afterwards, even when nothing was missing.
    ''' </summary>
    Private Sub felderNachladen()

        Dim felderColl As Collection

        Dim changeFields As String = ""

        Try

            ' The check inside the lock means a caller that queued behind a finished load returns
            ' at once.
            SyncLock actUpdateDaten

                'bereits geladen?
                If actIstVollständigGeladen Then Return
                'falls nicht schon geladen infrage kommende Felder markieren
                changeFields = ""

                felderColl = actDefinition.getDefaultEigenschaften
                If felderColl Is Nothing Then Return

                Dim n = felderColl.Count

                For i As Integer = 1 To n
                    Dim felddef As ClassObjektEigenschaft = felderColl(i)

                    'Unnötige überspringen
                    If felddef.actTyp = eigenschaftTyp.Relation Then Continue For

                    If actRecord.actRecord.existFeld(felddef.actGebundenAn) Then
                    Else
                        'hinzunehmen
                        If changeFields <> "" Then changeFields &= ","
                        changeFields &= felddef.actGebundenAn
                    End If

                Next

                'gibt es zu laden?
                If changeFields <> "" Then
                    'es gibt zu laden
                    Dim selektion As String = "system_ID='" & actIDInstanz & "'"
                    Dim loadRecord As ClassDbRecord

                    ' alle lets soft-deleted records load their remaining fields too.
                    loadRecord = actApplikation.loadRecordSel(actDefinition.actIDHauptGruppe, changeFields, selektion, "", True, ModulObjTypConst.deleteAuswahl.alle, False)
                    ' Without a found row, actIstVollständigGeladen stays False, so the next read
                    ' tries the load again.
                    If loadRecord Is Nothing Then Return
                    If loadRecord.actIstNeu Then Return

                    For i = 0 To loadRecord.actFelder.Count - 1

                        Dim fld As ClassDbFeld = loadRecord.actFelder.Values(i)

                        ' system_ID and system_idObject are already present from the constructor
                        ' or an earlier load, so they are skipped. "#system_idObject" is added
                        ' only if absent. Every other field was missing when the list was built,
                        ' so it is added directly.
                        Select Case fld.actGebundenAn
                            Case "system_ID" 'nicht notwendig
                            Case "system_idObject" 'nicht notwendig
                            Case "#system_idObject"
                                If actRecord.actRecord.existFeld(fld.actGebundenAn) = False Then actRecord.actRecord.add(fld)
                            Case Else
                                actRecord.actRecord.add(fld)
                        End Select

                    Next

                End If

                ' Set even when changeFields was empty, so later updateDaten calls return without
                ' checking single fields.
                actIstVollständigGeladen = True

            End SyncLock

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Ermittelt die vollständige Adresse (das Adressfeld aufgelöst) der aktuellen Instanz
    ''' </summary>
    Public Function getAdresse() As String

        ' For records whose root object is the address object, the instance ID is the address
        ' itself. Otherwise the result is the value of the definition's address field as a string.
        ' Nothing is returned when there is no definition or no address field is configured.
        Dim erg As String = Nothing

        Try

            If actDefinition Is Nothing = False Then

                If actDefinition.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen Then
                    erg = actIDInstanz
                Else
                    If actDefinition.actAdressFeld = "" Then Exit Function
                    erg = nzStr(getValue(actDefinition.actAdressFeld))

                End If

            End If

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Returns Nothing when the definition has no property bound to gebundenAn.
    ''' </summary>
    Public Function getValue(gebundenAn As String) As Object

        Dim erg As Object = Nothing

        Try

            Dim eigenschaft As ClassObjektEigenschaft = actDefinition.findEigenschaft(gebundenAn, True)
            If eigenschaft Is Nothing Then Exit Function

            erg = getValue(eigenschaft)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Missing fields are loaded through updateDaten before the read, so a partly loaded record
    ''' still returns the stored value. Returns Nothing if that load step reports failure.
    ''' </summary>
    Public Function getValue(eigenschaft As ClassObjektEigenschaft) As Object

        Dim erg As Object = Nothing

        Try

            If updateDaten(eigenschaft) = False Then Exit Function
            erg = actRecord.getValue(eigenschaft.actGebundenAn, True)


        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Returns "" when no property is bound to gebundenAn.
    ''' </summary>
    Public Function getText(gebundenAn As String, Optional jahreAnzeigen As Boolean = False) As String
        Dim erg As String = ""

        Try


            Dim eigenschaft As ClassObjektEigenschaft = actDefinition.findEigenschaft(gebundenAn, True)
            If eigenschaft Is Nothing Then Return erg
            erg = getText(eigenschaft, jahreAnzeigen)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Formatting is delegated to the application's data folder access, which gets the inner record
    ''' and the property.
    ''' </summary>
    Public Function getText(eigenschaft As ClassObjektEigenschaft, Optional jahreAnzeigen As Boolean = False) As String
        Dim erg As String = ""

        Try

            If updateDaten(eigenschaft) = False Then Return erg
            ' jahreAnzeigen is passed through unchanged; getKurzinfo always passes False.
            erg = actApplikation.actDatenordnerZugriff.getTextEx(actRecord.actRecord, eigenschaft, jahreAnzeigen)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function


    ''' <summary>
    ''' Does nothing when no property is bound to gebundenAn; the actual write happens in the
    ''' overload below.
    ''' </summary>
    Public Sub setValue(gebundenAn As String, wert As Object, Optional checkVorhanden As Boolean = True)

        Try

            Dim eigenschaft As ClassObjektEigenschaft = actDefinition.findEigenschaft(gebundenAn, True)
            If eigenschaft Is Nothing Then Exit Sub

            setValue(eigenschaft, wert, checkVorhanden)

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Writes the value into the wrapper, removes the companion "#" field and raises valueChanged.
    ''' Example: setValue on a property bound to "Preis" removes a field "#Preis" if one exists. If
    ''' the wrapper's setValue returns False, neither the removal nor the event happens.
    ''' </summary>
    Public Sub setValue(eigenschaft As ClassObjektEigenschaft, wert As Object, Optional checkVorhanden As Boolean = True)

        Try

            ' checkVorhanden stays True only when the field already exists in the inner record;
            ' for an absent field False is passed on.
            If checkVorhanden AndAlso actRecord.actRecord.existFeld(eigenschaft.actGebundenAn) = False Then checkVorhanden = False


            'set value
            If actRecord.setValue(eigenschaft.actGebundenAn, wert, checkVorhanden) = False Then Exit Sub


            'remove formel
            Dim key As String = "#" & eigenschaft.actGebundenAn
            ' Only a successful write removes the "#" field; felderNachladen is where such fields
            ' get added.
            If actRecord.actRecord.existFeld(key) Then actRecord.actRecord.removeFeld(key)

            ' Raised once for each successful write, so handlers also see writes made by formulas
            ' and defaults.
            RaiseEvent valueChanged(eigenschaft)


        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Joins the non-empty texts of the short-info properties with ", ", each shortened by
    ''' cutString. Example: texts "Meier", "" and "Berlin" give "Meier, Berlin". With no text at
    ''' all, the instance ID is used, and a deleted record gets the prefix "Gelöscht: ".
    ''' </summary>
    Public Function getKurzinfo() As String

        Dim erg As String = ""

        Try

            If actDefinition Is Nothing Then Return erg
            Dim kurzinfoColl As Collection = actDefinition.getKurzinfoEigenschaften

            For Each element As ClassObjektEigenschaft In kurzinfoColl
                Dim wert As String
                wert = getText(element, False) 'anzahl Jahre hat bei Kurzinfo keinen Sinn!


                If wert <> "" Then
                    If erg <> "" Then erg &= ", "
                    erg &= cutString(wert)
                End If


            Next

            ' The ID fallback comes before the deleted prefix, so a deleted record without text
            ' reads "Gelöscht: " followed by its ID.
            If erg = "" Then erg = actIDInstanz

            If getDeleted() Then
                erg = "Gelöscht: " & erg
            End If

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' The father instance ID is read from the definition's father field, and the record is built
    ''' from that property's sub-object definition. Returns Nothing when no father field is
    ''' configured, the value is empty or no definition is found. vaterEigenschaft is filled even
    ''' when the cached father is returned.
    ''' </summary>
    Public Function getVater(Optional ByRef vaterEigenschaft As ClassObjektEigenschaft = Nothing) As ClassObjektRecord

        Dim erg As ClassObjektRecord = Nothing

        Try

            If actDefinition.actVaterFeld = "" Then Exit Function
            vaterEigenschaft = actDefinition.findEigenschaft(actDefinition.actVaterFeld, True)
            If vaterEigenschaft Is Nothing Then Exit Function
            ' Once cached, actVater is returned without rereading the father field, so a later
            ' change of that field is not reflected here.
            If actVater Is Nothing Then

                Dim vaterIDInstanz As String = nzStr(getValue(vaterEigenschaft))

                If vaterIDInstanz = "" Then Exit Function

                Dim unterDef As ClassObjektDefinition
                unterDef = vaterEigenschaft.getUnterObjektDefinition(Nothing)
                If unterDef Is Nothing Then Exit Function

                actVater = newObjektRecord(actApplikation, unterDef, vaterIDInstanz, ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, False)

            End If

            erg = actVater


        Catch ex As Exception
            showError(ex)

        End Try


        Return erg

    End Function

    ''' <summary>
    ''' A record counts as deleted when system_delete_at holds a non-null date; delete sets it and
    ''' restore clears it. Reading it may trigger the lazy field load.
    ''' </summary>
    Public Function getDeleted() As Boolean
        Dim erg As Boolean = False

        Try
            erg = Not isNull(getValue("system_delete_at"), dbFeldTyp.typDatum)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' A new record here means one that is not yet saved; update clears the flag after a successful
    ''' save.
    ''' </summary>
    Public Function isNew() As Boolean

        Dim erg As Boolean = False

        Try

            erg = actRecord.istNeu

        Catch ex As Exception

            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Compares the base object ID of both definitions and the instance IDs, so two records with
    ''' different derived definitions but the same base object and ID count as equal. Both
    ''' comparisons ignore case.
    ''' </summary>
    Public Function isEqual(record As ClassObjektRecord) As Boolean

        Dim erg As Boolean = False

        Try

            If record Is Nothing Then Exit Function
            erg = (actDefinition.actIDBasisObjekt = record.actDefinition.actIDBasisObjekt) And (actIDInstanz = record.actIDInstanz)


        Catch ex As Exception

            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Unlike its neighbours this has no Try, so an exception from actRecord reaches the caller.
    ''' </summary>
    Public Function isChanged() As Boolean

        Return actRecord.istChanged()

    End Function

    ''' <summary>
    ''' Returns the status last stored by beginEdit or endEdit; the database lock is not queried.
    ''' </summary>
    Public Function getEditStatus() As ModulObjTypConst.typEditStatus

        Return actEditStatus
    End Function


    ''' <summary>
    ''' Joins the non-empty texts of the list properties with trennzeichen. Properties whose
    ''' actGebundenAn is a key in ohneFelder are left out, so that collection has to be keyed by
    ''' field name. Example: with inclFeldname and "; ", the result is "Name: Meier; Ort: Berlin".
    ''' With no text, the instance ID is returned unless leerFallsKeinInfo is set.
    ''' </summary>
    Public Function getListeinfoZeile(Optional ohneFelder As Collection = Nothing, Optional leerFallsKeinInfo As Boolean = False, Optional inclFeldname As Boolean = False, Optional trennzeichen As String = ", ") As String

        Dim erg = ""

        Try

            Dim felderColl As Collection

            Dim value As String

            felderColl = actDefinition.getListeEigenschaften()
            For Each element As ClassObjektEigenschaft In felderColl

                Dim flagOk As Boolean = True

                If ohneFelder Is Nothing = False Then
                    'feld dabei?
                    If ohneFelder.Contains(element.actGebundenAn) Then flagOk = False
                End If

                If flagOk Then
                    value = getText(element)

                    If value <> "" Then
                        If inclFeldname Then value = element.actBezeichnung & ": " & value
                        If erg <> "" Then erg &= trennzeichen
                        erg &= value
                    End If
                End If


            Next

            If erg = "" And leerFallsKeinInfo = False Then erg = actIDInstanz

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' New records always get "195", whatever their edit status. Otherwise edit, locked and
    ''' verboten map to "193", "196" and "194" and return at once. Any other status gives "192" for
    ''' a deleted record and "" otherwise, so a deleted record in edit status still gets "193".
    ''' </summary>
    Public Function getEditImageIndex() As String
        Dim erg As String = ""

        Try

            If isNew() Then
                erg = "195"
            Else
                ' The status is checked before the deleted flag, so the edit image wins over the
                ' deleted one.
                Select Case actEditStatus

                    Case ModulObjTypConst.typEditStatus.edit
                        erg = "193"
                        Return erg

                    Case ModulObjTypConst.typEditStatus.locked
                        erg = "196"
                        Return erg

                    Case ModulObjTypConst.typEditStatus.verboten
                        erg = "194"
                        Return erg

                End Select

                If getDeleted() Then
                    erg = "192"
                End If

            End If


        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function

    ''' <summary>
    ''' Deleted records never enter editing. verboten is kept: later calls return False
    ''' without asking again, and endEdit only acts on edit. New records become active
    ''' without a lock.
    ''' </summary>
    Public Function beginEdit(inclReload As Boolean) As Boolean

        ' Returns True when editing is active afterwards. An already active edit returns True
        ' without raising recordNewEditStatus, and a stored verboten returns False without raising
        ' it either.
        Dim erg As Boolean = False

        Try

            If getDeleted() Then Exit Function

            Select Case actEditStatus

                Case ModulObjTypConst.typEditStatus.edit
                    erg = True
                Case ModulObjTypConst.typEditStatus.verboten
                Case Else
                    Dim flagAktiv As Boolean = True

                    If isNew() Then
                        'nichts tun
                    Else
                        'falls möglich, aktivieren
                        If actApplikation.getRechtÄndern(actDefinition) = False Then
                            actEditStatus = ModulObjTypConst.typEditStatus.verboten
                            flagAktiv = False

                        Else

                            ' The lock owner is written as "computer name/Windows user name".
                            Dim lockUser As String = getPcName() & "/" & Environment.UserName
                            ' The returned status replaces actEditStatus. Anything but edit
                            ' leaves editing off.
                            actEditStatus = actApplikation.lockRecord(actDefinition, actIDInstanz, lockUser, actLockInfo)

                            If actEditStatus = ModulObjTypConst.typEditStatus.edit Then
                                ' The reload only happens after the lock is taken, so editing
                                ' starts from the database state. reload itself skips loading when
                                ' the database timestamp is not newer.
                                If inclReload Then reload()
                            Else
                                flagAktiv = False
                            End If

                        End If

                    End If

                    If flagAktiv Then
                        actEditStatus = ModulObjTypConst.typEditStatus.edit
                        erg = True
                    End If

                    ' Raised on every path through this branch, both when editing starts and when
                    ' the lock or the right is refused.
                    RaiseEvent recordNewEditStatus()

            End Select

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Does nothing unless editing is active or when actIgnoreEndEdit is set. If unlockRecord
    ''' fails, the status stays edit. New records hold no lock, so only the status is reset.
    ''' </summary>
    Public Sub endEdit()

        Try

            ' Only an active edit is ended; endEdit never touches verboten or locked.
            If actIgnoreEndEdit OrElse actEditStatus <> ModulObjTypConst.typEditStatus.edit Then Exit Sub

            If isNew() = False Then
                If actApplikation.unlockRecord(actDefinition, actIDInstanz) = False Then Exit Sub
            End If

            ' offen lets a later beginEdit try to take the lock again.
            actEditStatus = ModulObjTypConst.typEditStatus.offen

            RaiseEvent recordNewEditStatus()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Saves pending changes in stages. First the recordBeforeUpdate veto, then an unchanged saved
    ''' record returns True without saving, then the rights check, an optional Yes/No/Cancel prompt,
    ''' an optional mandatory-field check, building the update record, handling an object type
    ''' switch, and saving. After a successful save the change list is cleared, the new flag is
    ''' dropped and recordInsertx or recordChanged is raised.
    ''' </summary>
    Public Function update(Optional protokollInfo As String = "", Optional dummy As Boolean = True, Optional inclAbfrage As Boolean = False, Optional flagCheckPflichtfelder As Boolean = False, Optional updateLernfähigeListen As Boolean = False) As Boolean


        Dim record As ClassDbRecord
        Dim flagDeleteRestore As Boolean = False
        Dim objID As String = ""
        Dim def As ClassObjektDefinition
        Dim flagIsNew As Boolean
        Dim flagExit As Boolean = False

        update = False

        Try

            ' Taken before the save because the new flag is cleared afterwards, and the choice of
            ' event depends on the state before saving.
            flagIsNew = isNew()

            ' A handler can veto the save by setting the ByRef flag; the method then returns
            ' False.
            RaiseEvent recordBeforeUpdate(flagExit)

            If flagExit Then Exit Function


            'check changed
            If (flagIsNew = False) And (isChanged() = False) Then
                ' Nothing to save counts as success; new records always continue, even without
                ' changes.
                update = True
                Exit Function
            End If

            'Check Rechte
            If actDefinition.isChatObjekt OrElse flagIsNew = True OrElse actApplikation.getRechtÄndern(actDefinition) Then
                'nothing
            Else
                aBMsgBox("Sie besitzen nicht die nötigen Rechte, um '{Info1}' zu ändern", actDefinition.actBezeichnung)
                Exit Function

            End If


            ' No returns True without saving, so callers treat it as done. Cancel returns False.
            If inclAbfrage Then
                Dim erg As MessageBoxResult = aBMsgBoxX("Datensatz speichern?", MessageBoxButton.YesNoCancel, MessageBoxResult.Yes)
                Select Case erg
                    Case MessageBoxResult.Cancel
                        Exit Function

                    Case MessageBoxResult.Yes
                    Case MessageBoxResult.No
                        update = True
                        Exit Function
                End Select
            End If

            If flagCheckPflichtfelder Then
                If checkPflichtfelder(True) = False Then Exit Function
            End If

            record = actRecord.getUpdateRecord(protokollInfo)
            If record Is Nothing Then Exit Function

            ' Read before the save and before resetChanges empties the change list.
            flagDeleteRestore = actRecord.actChangeFields.Contains("system_delete_at")


            'idObject ermitteln
            Dim feldObjID As ClassDbFeld = record.findFeldx("system_idObject")
            If feldObjID Is Nothing Then
                objID = actDefinition.actIDObjekt
            Else
                objID = nzStr(feldObjID.actWert)
            End If


            'Falls Objekt geändert wird (eigenes Splitting uf Tabellen)
            If objID <> actDefinition.actIDObjekt Then

                def = actApplikation.getObjektDefinition(objID, True)
                If def Is Nothing Then Exit Function
                'Nur innerhalb der Hauptgruppe
                If actDefinition.actIDHauptGruppe <> def.actIDHauptGruppe Then
                    aBMsgBox("Objekttyp kann nur innerhalb einer Hauptgruppe umgestellt werden")
                    Exit Function
                End If
            End If


            ' On failure nothing is reset, so the changes stay pending and a new record stays new.
            If actApplikation.saveRecord(record, objID, True, updateLernfähigeListen) = False Then Exit Function

            ' def is only assigned in the type-switch branch above; otherwise it is Nothing and
            ' the definition stays unchanged.
            If def IsNot Nothing Then actDefinition = def


            ' Cleared only after the save succeeds, so the next update without edits returns early
            ' as unchanged.
            actRecord.resetChanges()
            actRecord.actRecord.actIstNeu = False

            If flagIsNew Then
                'Ereignis auslösen
                RaiseEvent recordInsertx()
            Else
                RaiseEvent recordChanged(flagDeleteRestore)
            End If

            update = True

        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' For each form property except relations and system_ID, up to three defaults are applied in
    ''' order: the value of an equality or prefix condition of the query, the next auto value, and
    ''' the standard formula with {} placeholders. Each later one that yields a value overwrites the
    ''' earlier one. The formula is evaluated against this record, so it can use values set earlier
    ''' in the loop.
    ''' </summary>
    Public Sub setStandardwerte(abfrage As ClassAbfrage)

        Dim wertStandard As String
        Dim dbdTyp As dbFeldTyp
        Dim wert As Object
        Dim flagOk As Boolean = True
        Dim bedingung As ClassBedingung
        Dim eigenschaft As ClassObjektEigenschaft
        Dim felderColl As Collection
        Dim utils As ClassPlatzhalterErsetzen


        Try


            utils = New ClassPlatzhalterErsetzen(actApplikation, Nothing)
            utils.actBenutzerPlatzhalterOhneRechte = True


            felderColl = actDefinition.getFormularEigenschaften()

            For Each eigenschaft In felderColl

                ' And does not short-circuit here, but both sides are plain comparisons.
                If eigenschaft.actTyp <> eigenschaftTyp.Relation And eigenschaft.actGebundenAn <> "system_ID" Then

                    'prüfen, ob in den Bedingungen ein Standardwert festgelegt ist
                    If Not (abfrage Is Nothing) Then

                        ' Only equality and prefix conditions give a default; for a prefix
                        ' condition actVon is used as it stands.
                        bedingung = abfrage.actSelektion.actBedingungen.findBedingung(eigenschaft.actGebundenAn)

                        If Not (bedingung Is Nothing) AndAlso
                           (bedingung.actArt = ClassBedingung.selektionsArt.gleich Or bedingung.actArt = ClassBedingung.selektionsArt.prefix) Then

                            'Standardwert auslesen und setzen
                            wert = bedingung.actVon

                            If Not (wert Is Nothing) Then setValue(eigenschaft.actGebundenAn, wert)

                        End If

                    End If


                    'autovalue setzen (falls vorhanden)
                    setAutoWert(eigenschaft)


                    'alten Platzhalter-Standartwert prüfen
                    wertStandard = eigenschaft.actStandard
                    ' An empty standard string means no formula default for this property.
                    If wertStandard <> "" Then

                        'check platzhalter
                        wert = Nothing

                        flagOk = utils.evalFeldFormel(wertStandard, Me,
                                                      Nothing, eigenschaft.actDatentypUser, dbdTyp, wert, eigenschaft.actBezeichnung, "{", "}")

                        'wert auf richtigen Datentyp mappen
                        flagOk = flagOk AndAlso dbdTyp <> dbFeldTyp.typUnbekannt AndAlso konvertData(wert, eigenschaft.actDatentypUser, wert)

                        ' The formula result is used only if evaluation succeeds, the result type
                        ' is known, it converts into the property's user data type and it is not
                        ' null, so an empty result never clears a value set by a condition or auto
                        ' value.
                        If flagOk AndAlso isNull(wert, eigenschaft.actDatentypUser) = False Then
                            setValue(eigenschaft, wert)
                        End If

                    End If
                End If

            Next


        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Only properties with actIDAutoValue get a value, taken from the application's
    ''' getNextAutoValue, and a Nothing result is ignored. Every call requests a new value, so
    ''' repeated setStandardwerte calls consume several.
    ''' </summary>
    Public Sub setAutoWert(eigenschaft As ClassObjektEigenschaft)

        Try

            If eigenschaft Is Nothing Then Exit Sub
            If eigenschaft.actIDAutoValue = "" Then Exit Sub

            Dim value = actApplikation.getNextAutoValue(eigenschaft)

            If value Is Nothing = False Then
                setValue(eigenschaft, value)
            End If

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Collects the labels of mandatory form properties the user may change whose value is null,
    ''' one per line. With inklMeldung the user is asked whether to continue, defaulting to No; No
    ''' returns False and Yes returns True. Without inklMeldung empty fields never block, and the
    ''' result is True.
    ''' </summary>
    Public Function checkPflichtfelder(inklMeldung As Boolean) As Boolean

        Dim erg As Boolean = False

        Try

            Dim felderColl As Collection
            Dim eigenschaft As ClassObjektEigenschaft
            Dim meldung As String = ""


            felderColl = actDefinition.getFormularEigenschaften()
            For Each eigenschaft In felderColl

                'Prüfung nur bei Pflichtfeldern, die verändert werden dürfen
                If eigenschaft.actPflichtangabe And actApplikation.actDatenordnerBenutzer.getEigenschaftRecht(actDefinition, eigenschaft).getRechtÄndern Then

                    ' Reading through getValue loads missing fields first, so an unloaded field is
                    ' not mistaken for an empty one.
                    If isNull(getValue(eigenschaft), eigenschaft.actDatentypUser) Then
                        'Pflichtfeld ist nicht gefüllt
                        If meldung <> "" Then meldung &= vbNewLine
                        meldung &= eigenschaft.actBezeichnung
                    End If

                End If

            Next


            ' And evaluates both sides, which costs nothing here; a prompt only appears when at
            ' least one field is missing.
            If (inklMeldung And (meldung <> "")) Then
                If aBMsgBoxX("Erwarte Eingabe für {Info1}. " & vbNewLine & "Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.No, "", vbNewLine & meldung) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If


            erg = True


        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function


    ''' <summary>Neuladen des Datensatzes</summary>
    Public Function reload(Optional immerNeuLaden As Boolean = False) As Boolean

        ' Replaces the inner record with a full copy from the database and discards local changes.
        ' A new record returns True without loading. A fully loaded record is only reloaded when
        ' the database's system_last_change_at is later than the local one: a database value of
        ' 10:05 against a local 10:00 reloads, and equal times skip. If either time is missing,
        ' the record is reloaded.
        Dim selektion As String
        Dim record As ClassDbRecord

        Dim updateAtDb, updateAkt As Date?
        Dim defID As String
        Dim newdef As ClassObjektDefinition
        Dim value As Object = Nothing

        reload = False

        Try

            If isNew() Then
                Return True
            End If


            SyncLock Me

                'falls Datum des Datensatzes in der Datenbank größer als das vorhandene ist.....neu laden

                selektion = "system_ID='" & actIDInstanz & "'"


                ' A record not yet fully loaded, or a forced reload, always loads all fields.
                If actIstVollständigGeladen And immerNeuLaden = False Then
                    If actApplikation.dlookup(actDefinition.actHauptGruppe, "system_last_change_at", actIDInstanz, value, Nothing) = False Then Exit Function
                    updateAtDb = value


                    'Änderungsdatum checken
                    updateAkt = getValue("system_last_change_at")

                    ' And evaluates both null checks, then the times are compared.
                    If updateAtDb Is Nothing = False And updateAkt Is Nothing = False Then
                        If updateAtDb <= updateAkt Then
                            'nicht notwendig
                            reload = True
                            Exit Function
                        End If
                    End If
                End If

                ' alle lets soft-deleted records be reloaded as well.
                record = actApplikation.loadRecordSel(actDefinition.actIDHauptGruppe, "*", selektion, "", True, ModulObjTypConst.deleteAuswahl.alle, True)

                If record Is Nothing Then Exit Function

                ' A row that comes back new means nothing was found: the record was removed or
                ' access was denied.
                If record.actIstNeu Then
                    'dann ist der Datensatz bereits gelöscht worden oder keine Zugriff
                    aBMsgBox("Sie haben nicht die notwendigen Rechte, um diesen Datensatz zu öffnen!")

                    Exit Function
                End If

                actIstVollständigGeladen = True
                ' The change list is cleared before the inner record is replaced, so unsaved edits
                ' are dropped rather than merged.
                actRecord.resetChanges()


                actRecord.actRecord = record


                'Überprüfen, ob falsches (abgeleitetes) static Objekt geladen war und nachträglich falsch geladen wurde
                defID = nzStr(record.getValue("system_idObject", True))
                ' If the stored object type differs from the current definition, the definition is
                ' switched; if it cannot be found, the method returns False after the record has
                ' already been replaced.
                If defID <> actDefinition.actIDObjekt Then
                    newdef = actApplikation.getObjektDefinition(defID, True)
                    If newdef Is Nothing Then Exit Function
                    actDefinition = newdef
                End If


            End SyncLock

            'Event auslösen
            RaiseEvent recordReload()

            ' Reached only after a real load; the recordReload event is raised outside the lock.
            reload = True

        Catch ex As Exception
            showError(ex)

        End Try

    End Function


    ''' <summary>
    ''' Lets code outside the class raise recordNeuVerworfen, which nothing in this class raises
    ''' itself.
    ''' </summary>
    Public Sub raiseRecordNeuVerworfen()
        Try

            RaiseEvent recordNeuVerworfen()

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Resolves the property by name and always allows creating the related row.
    ''' </summary>
    Public Function getObjektZeile(objFeld As String, Optional inclMeldung As Boolean = True, Optional inclReload As Boolean = False, Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassObjektRecord

        Dim erg As ClassObjektRecord = Nothing

        Try

            Dim eigenschaft As ClassObjektEigenschaft = actDefinition.findEigenschaft(objFeld, inclMeldung)
            If eigenschaft Is Nothing Then Exit Function

            erg = getObjektZeile(eigenschaft, True, inclMeldung, inclReload, delAuswahl)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>Abfrage eigenen Datensatz oder (falls noch nicht geladen) id-vorgabe der Eigenschaft</summary>
    ''' <remarks>eingebaut am 02.05.2018</remarks>
    Public Function getObjektZeile(eigenschaft As ClassObjektEigenschaft, Optional anlegenFallsNichtVorhanden As Boolean = True, Optional inclMeldung As Boolean = True, Optional inclReload As Boolean = False, Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassObjektRecord

        ' Returns the related object named by an Objekt-type property, cached in actObjektZeilen
        ' under "IDHauptGruppe/ID". Returns Nothing for other property types, a missing
        ' definition, missing open rights or an empty value.
        Dim erg As ClassObjektRecord = Nothing
        Dim definVater As ClassObjektDefinition
        Dim objIDVater As String
        Dim zeile As String
        Dim key As String


        Try

            If eigenschaft.actTyp <> eigenschaftTyp.Objekt Then Exit Function


            'def ermitteln
            definVater = eigenschaft.getUnterObjektDefinition(actRecord.actRecord)
            If definVater Is Nothing Then Exit Function

            'check Rechte
            If actApplikation.getRechtÖffnen(definVater) = False Then Exit Function

            objIDVater = nzStr(getValue(eigenschaft))
            If objIDVater = "" Then Exit Function
            ' Example: main group "G1" and value "abc" give the key "G1/abc", so two properties
            ' pointing at the same instance share one cached object.
            zeile = definVater.actIDHauptGruppe & "/" & objIDVater


            SyncLock Me

                'Ist die Zeile bereits vorhanden?
                erg = findObjektZeile(zeile)
                If erg Is Nothing = False Then

                    ' A cached row is only reloaded on request, and then with a forced reload.
                    If inclReload Then erg.reload(True)

                ElseIf anlegenFallsNichtVorhanden Then

                    ' A deleted record also loads deleted related objects, so its links still
                    ' resolve.
                    If getDeleted() Then delAuswahl = ModulObjTypConst.deleteAuswahl.alle

                    erg = newObjektRecord(actApplikation, definVater.actHauptGruppe, objIDVater, delAuswahl, "*", True, inclMeldung)
                    If erg Is Nothing Then Exit Function

                    If actObjektZeilen Is Nothing Then actObjektZeilen = New Collection
                    key = zeile
                    ' Added only after a successful load. The lookup and the Add run under the
                    ' same lock, so the key cannot already exist here.
                    actObjektZeilen.Add(erg, key)

                End If

            End SyncLock


        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty key, an empty cache or an unknown key.
    ''' </summary>
    Public Function findObjektZeile(key As String) As ClassObjektRecord

        Dim erg = Nothing

        Try

            If key = "" Then Exit Function
            If actObjektZeilen Is Nothing Then Exit Function
            If actObjektZeilen.Contains(key) = False Then Exit Function

            erg = actObjektZeilen(key)

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg
    End Function


    ''' <summary>
    ''' New records cannot be deleted or restored. Only a delete asks for confirmation, and only
    ''' when mitAbfrage is set.
    ''' </summary>
    Public Function deleteRestoreDatensatz(flagRestore As Boolean, Optional mitAbfrage As Boolean = True, Optional protokollInfo As String = "", Optional löschDatum As Date? = Nothing) As Boolean

        Dim erg As Boolean = False

        Try

            If isNew() Then Exit Function

            If flagRestore = False Then
                If mitAbfrage Then
                    'abfrage stellen
                    If löschBestätigung(Me) = False Then Exit Function
                End If
            End If

            'löschen/wiederherstellen

            If flagRestore Then
                If restore(protokollInfo) = False Then Exit Function
            Else
                If delete(löschDatum, protokollInfo) = False Then Exit Function
            End If


            erg = True

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' A soft delete: system_delete_at is set and saved. Chat objects skip the delete right check.
    ''' The date defaults to now and the log info defaults to "Gelöscht". If saving fails, the date
    ''' is cleared again so the in-memory record does not look deleted.
    ''' </summary>
    Public Function delete(Optional datum As Date? = Nothing, Optional protokollInfo As String = "") As Boolean

        Dim erg As Boolean = False
        Dim löschDatum As Date

        Try

            If isNew() Then Exit Function


            If actDefinition.isChatObjekt OrElse actApplikation.getRechtLöschen(actDefinition) Then
                'Rechte OK
            Else
                aBMsgBox("Sie besitzen nicht die nötigen Rechte, um '{Info1}' zu löschen", actDefinition.actBezeichnung)
                Exit Function
            End If

            'datum ermitteln
            If datum Is Nothing Then datum = Now
            löschDatum = datum

            ' Goes through this class's setValue, so valueChanged is raised for the delete date.
            setValue("system_delete_at", löschDatum) 'setvalue direkt auslösen!

            'Spezialfall: leere ProtokollInfo
            If protokollInfo = "" Then protokollInfo = "Gelöscht"

            ' update runs without a prompt or mandatory-field check, but still applies its change
            ' right check and the recordBeforeUpdate veto.
            erg = update(protokollInfo, True)

            'falls Fehler, Datum entfernen
            If erg = False Then setValue("system_delete_at", Nothing) 'setvalue direkt auslösen!

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Clears system_delete_at and saves with the log info "Wiederhergestellt" by default; the only
    ''' rights check is the one inside update.
    ''' </summary>
    Public Function restore(Optional protokollInfo As String = "") As Boolean

        Dim erg As Boolean = False

        Try

            If isNew() Then Exit Function

            setValue("system_delete_at", Nothing)

            'Spezialfall: leere ProtokollInfo
            If protokollInfo = "" Then protokollInfo = "Wiederhergestellt"

            erg = update(protokollInfo, True)


        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function


    ''' <summary>
    ''' Loads the active records linked through a relation property of this saved record. A given
    ''' subDefAbleitung has to derive from the relation's target definition and then replaces it.
    ''' Returns Nothing for non-relation properties, new records and any failed check.
    ''' </summary>
    Public Function getRelationObjektRecordset(eigenschaft As ClassObjektEigenschaft, loadDirect As Boolean, Optional zusatzSelektion As String = "", Optional subDefAbleitung As ClassObjektDefinition = Nothing, Optional sortierung As String = "") As ClassObjektRecordset

        Dim erg As ClassObjektRecordset = Nothing

        Try

            If eigenschaft.actTyp <> eigenschaftTyp.Relation Then Exit Function
            If isNew() Then Exit Function

            'check Rechte (redundant zu loadREcords)
            Dim def As ClassObjektDefinition = eigenschaft.getUnterObjektDefinition(Nothing)
            If def Is Nothing Then Exit Function


            'ableitungstypen ggf. ausgelesen
            If subDefAbleitung Is Nothing = False Then

                'Prüfen ob auch wirklich dieses Objekt ein Abkömmlung ist (redundant zum loadRecords!?)
                If subDefAbleitung.istAbleitung(def) = False Then
                    aBMsgBox("Erwarte Ableitung")
                    Exit Function
                End If

                ' From here on the derived definition decides the table, sort order and rights of
                ' the load.
                def = subDefAbleitung

            End If


            Dim selektion As String
            Dim felder As String

            ' loadDirect loads all fields; otherwise only system_ID is loaded, and fields come
            ' later on demand.
            If loadDirect Then
                felder = "*"
            Else
                felder = "system_ID"
            End If

            If sortierung = "" Then sortierung = def.actSortierung


            'merge subDef-Erweiterung
            selektion = eigenschaft.getRelationSelektion(actIDInstanz)


            ' The extra selection is joined with AND to the relation's own selection for this
            ' instance.
            selektion = appendBedingung(selektion, zusatzSelektion, "AND")

            ' Only active records are loaded, so soft-deleted related records are not included.
            Dim dat = actApplikation.loadRecords(def, felder, selektion, sortierung, 0, True, ModulObjTypConst.deleteAuswahl.nurAktive, Nothing, Nothing)
            If dat Is Nothing Then Exit Function

            erg = dat

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function


    ''' <summary> aktualisiert alle Rechenfelder sowie bei Rückgabe True die Formelfelder - als Rückgabe kann das Ergebnis im Formelfeld überprüft werden</summary>
    ''' <param name="geänderteFeld">das zuletzt geänderte Feld (Rekursion wird abgebrochen, wenn kein Rechenfeld mehr aufgerufen wird)</param>
    ''' <param name="standartWertFormeln">falls True werden die Standartformeln, ansonsten die Wertformeln betrachtet</param>
    Public Function recalcFormeln(Optional geänderteFeld As String = "", Optional standartWertFormeln As Boolean = False) As Boolean

        ' Starts a fresh set of formula fields, collects those to evaluate, evaluates them with
        ' dependencies resolved, then drops the set. Returns False when there is nothing to
        ' evaluate, on a circular reference or on an invalid placeholder. geänderteFeld limits the
        ' work to formulas that depend on that field; an empty value recomputes every one.
        Dim erg As Boolean = False

        Try

            'reset all "Rechenaufträge"
            actFormelFelder = New Collection
            'prüfe alle Feldwerte
            insertFormelFelder(standartWertFormeln)
            'erzeuge alle neuen Werte; es werden alle Werte erzeugt, da eigentlich keine Rechenoperationen auf dem Server laufen sollen
            erg = updateFormelFelder(standartWertFormeln, geänderteFeld)


            ' Reset so findFormelFeld finds nothing outside a calculation.
            actFormelFelder = Nothing


        Catch ex As Exception
            showError(ex)

        End Try

        Return erg

    End Function

    ''' <summary>
    ''' Collects every non-relation default property with a formula, in status open.
    ''' </summary>
    Private Sub insertFormelFelder(standartWertFormeln As Boolean)


        Dim formel As String
        Dim eigenschaft As ClassObjektEigenschaft
        Dim formelFeld As ClassObjektFeldFormel

        Try

            Dim felderColl As Collection = actDefinition.getDefaultEigenschaften()

            For Each eigenschaft In felderColl

                If eigenschaft.actTyp <> eigenschaftTyp.Relation Then

                    formel = getFormel(eigenschaft, standartWertFormeln)

                    If formel <> "" Then
                        ' A standard-value formula only applies to an empty field, so a value
                        ' already entered is kept. A value formula is always recomputed.
                        If standartWertFormeln Then

                            'Standartwertformel
                            'falls wert bereits eingetragen, wird nichts getan
                            If isNull(getValue(eigenschaft), eigenschaft.actDatentypUser) = False Then formel = ""

                        Else

                            'wertformel immer ausrechnen

                        End If
                    End If

                    ' Keyed by actGebundenAn so findFormelFeld can reach dependencies by field
                    ' name.
                    If formel <> "" Then
                        'Eigenschaft inkl Formel aufnehmen
                        formelFeld = New ClassObjektFeldFormel(eigenschaft, ClassObjektFeldFormel.feldStatusTyp.statusOffen)
                        actFormelFelder.Add(formelFeld, eigenschaft.actGebundenAn)
                    End If

                End If

            Next

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Fields already finished through the recursion of an earlier field are skipped by their
    ''' status, so each formula is evaluated at most once per run.
    ''' </summary>
    Private Function updateFormelFelder(standartWertFormeln As Boolean, geänderteFeld As String) As Boolean
        Dim erg As Boolean = False

        Try

            ' An empty set returns False, which recalcFormeln passes on.
            If actFormelFelder.Count = 0 Then Exit Function

            Dim platzhalterObj As New ClassPlatzhalterErsetzen(actApplikation, Nothing)
            platzhalterObj.actBenutzerPlatzhalterOhneRechte = True

            ' The first failure stops the loop, and the remaining fields stay unevaluated.
            For Each feld As ClassObjektFeldFormel In actFormelFelder

                If updateFormelFeld(platzhalterObj, feld, standartWertFormeln, geänderteFeld) = False Then Exit Function

            Next

            erg = True

        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function

    ''' <summary>
    ''' Works through each field's status: open, then in calculation, then changed or unchanged.
    ''' Each {...} placeholder of the formula is inspected. User placeholders never trigger, system
    ''' placeholders always do, and property placeholders trigger when they name geänderteFeld or a
    ''' formula field that changed after its own recursive update. Example: with "{Netto}+{Steuer}"
    ''' and geänderteFeld "Netto", the field is evaluated.
    ''' </summary>
    Private Function updateFormelFeld(platzhalterObj As ClassPlatzhalterErsetzen, feld As ClassObjektFeldFormel, standartWertFormeln As Boolean, geänderteFeld As String) As Boolean

        Dim bezeichnung As String
        Dim starter As String = ""
        Dim teilstring As String
        Dim rest As Integer = 0
        Dim infoEinheit As String = ""
        Dim posStarter As Integer
        Dim posEnde As Integer
        Dim formel As String
        Dim pos As Integer
        Dim eigenschaft As ClassObjektEigenschaft
        Dim feld2 As ClassObjektFeldFormel
        Dim flagOk As Boolean
        Dim flagUpdate As Boolean = False


        updateFormelFeld = False

        Try

            ' A field still in calculation when reached again means a formula depends on itself
            ' through a chain: the chain is reported and the whole run fails.
            Select Case feld.actFeldStatus

                Case ClassObjektFeldFormel.feldStatusTyp.statusInBerechnung
                    bezeichnung = feld.actEigenschaft.actBezeichnung
                    aBMsgBox("Zirkel-Berechnung im Formelfeld '{Info1}'", bezeichnung)
                    Exit Function

                ' Already settled fields return True at once.
                Case ClassObjektFeldFormel.feldStatusTyp.statusUnverändert, ClassObjektFeldFormel.feldStatusTyp.statusVerändert
                    'nicht notwendig
                    updateFormelFeld = True
                    Exit Function

                Case Else
                    'Feld updaten
                    bezeichnung = feld.actEigenschaft.actBezeichnung

                    'Prüfen, ob das zu berechnende Feld abhängig von änderungen in dieser Zeile ist, ansonsten keine neu-berechnung vornehmen
                    formel = getFormel(feld.actEigenschaft, standartWertFormeln)

                    ' Marked before the scan so that a cycle back to this field is detected.
                    feld.actFeldStatus = ClassObjektFeldFormel.feldStatusTyp.statusInBerechnung


                    flagUpdate = False
                    pos = 1


                    Do

                        ' InStr is 1-based and returns 0 when nothing is found.
                        posStarter = InStr(pos, formel, "{")
                        If posStarter = 0 Then
                            'es ist kein weiterer Starter da
                            Exit Do
                        End If

                        ' An unmatched "{" ends the scan. For "{A}", posStarter is 1 and posEnde
                        ' is 3, so Mid(formel, 2, 1) gives "A".
                        posEnde = InStr(posStarter + 1, formel, "}")
                        If posEnde = 0 Then
                            'es ist kein Ende da
                            Exit Do
                        End If


                        'There is a field in this record?
                        teilstring = Mid(formel, posStarter + 1, posEnde - posStarter - 1)

                        'Evt. Einheiten-Angabe auftrennen in Starter/Bezeichnung und Ende
                        If zerlegePlatzhalter(teilstring, starter, rest, infoEinheit) = False Then
                            ' An invalid placeholder fails the whole recalculation.
                            aBMsgBox("Ungütige Platzhalter '{Info1}' im Formelfeld '{Info2}'", teilstring, bezeichnung)
                            Exit Function
                        End If

                        ' User placeholders cannot change inside this record, so they never
                        ' trigger a recalculation.
                        If starter = "Benutzer" Then

                            'Platzhalter direkt auswerten
                            'nichts tun

                        Else

                            ' A non-empty result from getSpezialPlatzhalter marks a system
                            ' placeholder, and those always trigger a recalculation.
                            If getSpezialPlatzhalter(actApplikation, actDefinition, starter, False) <> "" Then

                                'Systemplatzhalter direkt auswerten
                                flagUpdate = True

                            Else

                                'Eigenschaft --> Typ
                                eigenschaft = actDefinition.findEigenschaftPlatzhalter(starter)
                                ' A placeholder matching no property fails the run with a message.
                                If eigenschaft Is Nothing Then
                                    aBMsgBox("Ungütige Angabe '{Info1}' im Formelfeld '{Info2}'", starter, bezeichnung)
                                    Exit Function
                                End If

                                'falls Eigenschaft = Feld, dann nichts zu tun
                                If feld.actEigenschaft Is eigenschaft Then
                                    'nichts tun

                                Else
                                    'evt. vorhandene (gebundene) Eigenschaft updaten
                                    If (eigenschaft Is Nothing) OrElse eigenschaft.actGebundenAn = geänderteFeld Then
                                        'nichts zu tun

                                        flagUpdate = True

                                    Else

                                        ' Only dependencies that have a formula themselves are
                                        ' updated first; plain fields found here never trigger.
                                        feld2 = findFormelFeld(eigenschaft.actGebundenAn)

                                        If Not (feld2 Is Nothing) Then

                                            'abhängiges Feld updaten
                                            flagOk = updateFormelFeld(platzhalterObj, feld2, standartWertFormeln, geänderteFeld)

                                            If flagOk = False Then Exit Function

                                            ' Only a dependency that was actually recomputed
                                            ' triggers this field, so a chain stops where nothing
                                            ' changed.
                                            If feld2.actFeldStatus = ClassObjektFeldFormel.feldStatusTyp.statusVerändert Then
                                                'es hat sich ein verändertes Feld in seinem Inhalt verändert, also weiterrechnen
                                                flagUpdate = True
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                        '_next
                        pos = posEnde + 1

                    Loop


                    ' Or evaluates both sides; an empty geänderteFeld means a full recalculation
                    ' of every formula.
                    If flagUpdate = True Or geänderteFeld = "" Then

                        'nach der schleife neu formel auswerten, da:
                        'die einzelnen zwischenschritte des updates auch nicht updaten die fehlermeldungen zurückgeben

                        flagOk = evalFormelFeld(platzhalterObj, feld, standartWertFormeln)
                        If flagOk = False Then Exit Function

                        ' Changed tells dependent fields further up the recursion to recompute
                        ' too.
                        feld.actFeldStatus = ClassObjektFeldFormel.feldStatusTyp.statusVerändert

                    Else
                        ' Unchanged stops dependent fields from recomputing because of this one.
                        feld.actFeldStatus = ClassObjektFeldFormel.feldStatusTyp.statusUnverändert
                    End If

                    'Feld darf nicht mehr upgedatet werden
                    updateFormelFeld = True

                    Exit Function

            End Select


        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Evaluates the formula against this record and writes the result through setValue, which
    ''' raises valueChanged and removes the "#" field. A result of unknown type, or one that does
    ''' not convert, leaves the value as it is but still returns True.
    ''' </summary>
    Private Function evalFormelFeld(platzhalterObj As ClassPlatzhalterErsetzen, ByRef feld As ClassObjektFeldFormel, standartWertFormeln As Boolean) As Boolean

        Dim dbdTyp As dbFeldTyp
        Dim flagOk As Boolean

        evalFormelFeld = False

        Try

            'Formel evaluieren
            Dim formel As String = getFormel(feld.actEigenschaft, standartWertFormeln)

            Dim wertInhalt As Object = Nothing
            ' Placeholders are delimited by "{" and "}", the same delimiters updateFormelFeld
            ' scans for.
            flagOk = platzhalterObj.evalFeldFormel(formel, Me, Nothing, feld.actEigenschaft.actDatentypUser, dbdTyp, wertInhalt, feld.actEigenschaft.actBezeichnung, "{", "}")

            If flagOk = False Then Exit Function

            'wert updaten
            If dbdTyp <> dbFeldTyp.typUnbekannt AndAlso konvertData(wertInhalt, feld.actEigenschaft.actDatentypUser, wertInhalt) Then

                ' Written through this class's setValue, so valueChanged is raised for every
                ' recomputed formula field.
                setValue(feld.actEigenschaft, wertInhalt)

            End If


            evalFormelFeld = True

        Catch ex As Exception
            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing outside recalcFormeln or for fields without a formula.
    ''' </summary>
    Private Function findFormelFeld(gebundenAn As String) As ClassObjektFeldFormel

        Dim erg As ClassObjektFeldFormel = Nothing

        Try

            If actFormelFelder Is Nothing Then Exit Function
            If actFormelFelder.Contains(gebundenAn) = False Then Exit Function

            erg = actFormelFelder(gebundenAn)


        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function

    'in Veraltung vom 09.08.2018
    Public Sub copyZeileToClipboard(selektion As ClassBedingungen)

        ' Without a selection, copies this record's form values, tab-separated. With a selection,
        ' the text comes from getRecordAlsText.
        Dim text As String = ""

        Try

            If selektion Is Nothing Then
                text = getAlsText()
            Else
                getRecordAlsText(Me, actDefinition, selektion, text)
            End If

            ' System.Windows.Clipboard needs an STA thread; failures go to showError.
            Clipboard.SetData(DataFormats.Text, text)

        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Empty texts are kept, so every form property takes one tab-separated column, for example
    ''' "Meier" + tab + tab + "Berlin".
    ''' </summary>
    Public Function getAlsText() As String

        Dim erg As String = ""

        Try

            Dim colFelder As Collection = actDefinition.getFormularEigenschaften
            For Each element As ClassObjektEigenschaft In colFelder

                If erg <> "" Then erg &= vbTab
                ' Tabs sit only between values, never before the first or after the last.
                erg &= getText(element)

            Next

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function


    ''' <summary>
    ''' Builds the history object from system_changes. A new record starts with an empty list. When
    ''' the definition has a system_changes property, the value is read through getValue; otherwise
    ''' it is queried as a single active row. Returns Nothing when that row is missing or its value
    ''' is empty.
    ''' </summary>
    Public Function getProtokoll() As ClassProtokollDatensatz

        Dim erg As ClassProtokollDatensatz = Nothing

        Try

            Dim changeList As String

            If isNew() Then
                changeList = ""
            Else
                ' feldVorhanden checks the definition, not whether the field is already loaded.
                If feldVorhanden("system_changes") Then
                    changeList = nzStr(getValue("system_changes"))
                Else

                    Dim liste As ClassDbRecordList
                    ' One row, selected by system_ID, active records only.
                    liste = actApplikation.loadRecords(actDefinition.actIDObjekt, "system_changes", "system_ID='" & actIDInstanz & "'", "", 1, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                    If liste Is Nothing OrElse liste.Count = 0 Then Exit Function

                    changeList = nzStr(liste(0).getValue("system_changes", True))
                    If changeList = "" Then Exit Function

                End If
            End If

            erg = New ClassProtokollDatensatz(actDefinition.actTableName, changeList)

        Catch ex As Exception
            showError(ex)

        End Try

        Return erg
    End Function


    ''' <summary>
    ''' Adds one entry for the current save to the existing history and returns it as a string
    ''' trimmed to maxHistorie entries. Every field is logged when the wrapper reports all fields as
    ''' changed, as for a new record; otherwise only the changed fields are logged. Returns "" when
    ''' getProtokoll gives Nothing.
    ''' </summary>
    Private Function getProtokollString(änderungsdatum As Date, maxHistorie As Integer, defaultProtokollInfo As String) As String
        Dim erg As String = ""

        Try

            Dim record As ClassProtokollDatensatz = getProtokoll()
            If record Is Nothing Then Return erg

            Dim changesColl As Collection

            ' When actChangedAll is set, every field of the inner record is logged.
            If actRecord.actChangedAll Then

                'alle Felder protokolieren (z.B. neuer Datensatz)
                changesColl = New Collection
                ' Keys are lowercased to match the lowercase names feldGeändert and the lookups
                ' below use.
                For Each feld In actRecord.actRecord.actFelder.Values
                    changesColl.Add(feld.actGebundenAn.ToLower, feld.actGebundenAn.ToLower)
                Next

            Else

                'alle geänderten Felder aufzeichnen (nur aktuelle Zeile)
                changesColl = actRecord.actChangeFields

            End If

            ' With no changes, no entry is added, but the existing history is still trimmed and
            ' returned.
            If changesColl.Count > 0 Then

                'neuen Eintrag vorbereiten

                Dim identifikation As String
                Dim info As String
                Dim save As ClassProtokollSave

                ' A changed last-change user or info field on the record wins over the current
                ' user and the default info.
                If changesColl.Contains("system_last_change_IDUser".ToLower) Then
                    'nimm die Eigenschaft des Datensatzes
                    identifikation = nzStr(getValue("system_last_change_IDUser"))
                Else
                    'nimm den aktuellen User
                    identifikation = actApplikation.actIDBenutzer
                End If

                If changesColl.Contains("system_last_change_info".ToLower) Then
                    'nimm die Eigenschaft des Datensatzes
                    info = nzStr(getValue("system_last_change_info"))
                Else
                    'vorhandene Eigenschaft nehmen
                    info = defaultProtokollInfo
                End If

                ' The millisecond is passed separately, so two saves within the same second stay
                ' apart.
                save = record.addSave(änderungsdatum, änderungsdatum.Millisecond, identifikation, info)

                Dim changeelement As String

                For Each changeelement In changesColl

                    ' Each logged field stores its current value as a neutral system string.
                    record.addChange(save, changeelement, dataToStringNeutralSystem(getValue(changeelement)), "")

                Next

            End If

            ' maxHistorie limits how many entries the returned list keeps.
            erg = record.getChangeList(maxHistorie)

        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function

    ''' <summary> setzt die Systemfelder für den Datensetz (Änderungsdatum usw.) und aktualisiert die Protokoll-Features</summary>
    Public Sub updateProtokoll(maxHistorie As Integer, defaultProtokollInfo As String, Optional änderungsdatum As Date? = Nothing)

        ' The change time defaults to now. The timestamp is written first and the history second,
        ' so the history is built after system_last_change_at already holds the new time.
        Try

            If änderungsdatum Is Nothing Then änderungsdatum = Now


            ' Written directly into the wrapper, bypassing this class's setValue, so no
            ' valueChanged is raised and no "#" field is removed.
            actRecord.setValue("system_last_change_at", änderungsdatum, False)


            ' getProtokollString reads values through getValue, so it sees the timestamp set just
            ' above.
            Dim erg As String = getProtokollString(änderungsdatum.Value, maxHistorie, defaultProtokollInfo)
            actRecord.setValue("system_changes", erg, False)


        Catch ex As Exception
            showError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Checks only whether the definition has such a property; the record may still lack the loaded
    ''' field.
    ''' </summary>
    Public Function feldVorhanden(gebundenAn As String) As Boolean
        Dim erg As Boolean = False

        Try

            erg = Not (actDefinition.findEigenschaft(gebundenAn, False) Is Nothing)

        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function


    ''' <summary>
    ''' Empties the inner record down to system_ID and system_idObject, marks the instance as not
    ''' fully loaded and clears its changes. Then every cached related row is reset and the cache is
    ''' dropped. The next read of an existing record loads its fields again, while a new record
    ''' starts over from initial values. actVater is left as it is.
    ''' </summary>
    Public Sub reset()

        Try

            'Attribute zurücksetzen
            Dim record = actRecord.actRecord

            SyncLock Me

                ' Fields are cleared in place on the inner record, not by replacing it.
                record.actFelder.Clear()
                record.setValueEx("system_ID", actIDInstanz)
                record.setValueEx("system_idObject", actDefinition.actIDObjekt)
                ' Cleared so the next getValue goes back to felderNachladen.
                actIstVollständigGeladen = False

                actRecord.resetChanges()


                'evt. abhängige Zeilen zurücksedzen
                If actObjektZeilen Is Nothing = False Then
                    ' Related rows are reset recursively before the cache is dropped.
                    Dim element As ClassObjektRecord
                    For Each element In actObjektZeilen
                        element.reset()
                    Next
                    actObjektZeilen = Nothing
                End If
            End SyncLock

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' The name is lowercased, matching the lowercase keys in actChangeFields. The answer is True
    ''' only until update, reload or reset clears the change list.
    ''' </summary>
    Public Function feldGeändert(gebundenAn As String) As Boolean
        Dim erg As Boolean = False

        Try

            erg = actRecord.actChangeFields.Contains(gebundenAn.ToLower)


        Catch ex As Exception
            showError(ex)

        End Try


        Return erg
    End Function

End Class
