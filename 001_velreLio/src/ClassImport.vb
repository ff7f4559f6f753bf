' Copies data records and document files from a source application into a target application,
' driven by an import status stored on each source record. importDatenordner walks the source's
' object-type list in import order and hands each type that also exists in the target to
' doImportDaten. doImportDaten streams the records flagged for update or insert, resolves owners
' and mapped IDs, copies the changed fields, saves the target record and then marks the source
' record as done. importDokumente separately copies archive files between the two servers. The
' public events and raise methods let a caller veto records or fields and supply parent fields,
' selections and status defaults through ByRef parameters; both applications must be passed to the
' constructor before any import runs.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports System.IO
Imports System.Data
Imports System.Collections.ObjectModel
Imports System
Imports System.Windows

''' <summary>
''' Holds the source and target applications that every import method reads from and writes to; the
''' instance carries no other state between calls.
''' </summary>
Public Class ClassImport

    ''' <summary>
    ''' Application the records, object-type list, mappings and archive files are read from.
    ''' </summary>
    Public actQuellApplikation As ClassApplikation
    ''' <summary>
    ''' Application the records and files are written to; its current user ID is stamped on every
    ''' saved record.
    ''' </summary>
    Public actZielApplikation As ClassApplikation

    ''' <summary>
    ''' Handlers answer through the ByRef parameters: setting abbruch to True skips the current
    ''' record, and the ByRef strings and collections carry their choices back to the raise method
    ''' that asked.
    ''' </summary>
    Public Delegate Sub beforeUpdateEventHandler(ByVal recordNach As ClassObjektRecord, ByRef abbruch As Boolean)
    Public Delegate Sub checkCopyFeldEventHandler(ByVal eigenschaft As ClassObjektEigenschaft, ByVal recordNach As ClassObjektRecord, ByVal recordVon As ClassObjektRecord, ByRef flagCopy As Boolean)
    Public Delegate Sub beforeCopyRecordEventHandler(ByVal recordVon As ClassObjektRecord, ByVal recordNach As ClassObjektRecord, ByRef abbruch As Boolean)
    Public Delegate Sub getUserAbgleichSelektionEventHandler(ByVal record As ClassObjektRecord, ByVal abgleichEigenschaften As Collection, ByRef abgleichSelektion As String, ByRef selImportZuordnung As String)
    Public Delegate Sub getUserAbgleichEigenschaftenEventHandler(ByVal def As ClassObjektDefinition, ByRef abgleichEigenschaften As Collection)
    Public Delegate Sub getUserVaterFeldEventHandler(ByVal record As ClassObjektRecord, ByRef vaterFeld As String)
    Public Delegate Sub getImportStatusEventHandler(ByVal def As ClassObjektDefinition, ByVal importDestID As String, ByRef importStatus As ModulObjTypConst.typImportStatus)
    Public Delegate Sub getAbgleichBereichEventHandler(ByVal def As ClassObjektDefinition, ByRef abgleichBereich As ModulObjTypConst.typAbgleichBereich)
    Public Delegate Sub getSelektionZiellisteEventHandler(ByVal record As ClassObjektRecord, ByRef selKrits As Collection)
    Public Delegate Sub getZusatzSelektionTempDatenEventHandler(ByVal def As ClassObjektDefinition, ByRef selektion As String)

    ''' <summary>
    ''' The events are raised either directly inside doImportDaten or through the public raise
    ''' methods below, so outside code can run the same hooks.
    ''' </summary>
    Public Event beforeUpdate As beforeUpdateEventHandler
    Public Event checkCopyFeld As checkCopyFeldEventHandler
    Public Event beforeCopyRecord As beforeCopyRecordEventHandler
    Public Event getUserAbgleichSelektion As getUserAbgleichSelektionEventHandler
    Public Event getUserAbgleichEigenschaften As getUserAbgleichEigenschaftenEventHandler
    Public Event getUserVaterFeld As getUserVaterFeldEventHandler
    Public Event getImportStatus As getImportStatusEventHandler
    Public Event getAbgleichBereich As getAbgleichBereichEventHandler
    Public Event getSelektionZielliste As getSelektionZiellisteEventHandler
    Public Event getZusatzSelektionTempDaten As getZusatzSelektionTempDatenEventHandler

    ''' <summary>
    ''' Only stores the two applications; any exception is shown through showError and not rethrown,
    ''' so the constructor never fails to the caller.
    ''' </summary>
    Public Sub New(ByVal quellApplikation As ClassApplikation, ByVal zielApplikation As ClassApplikation)
        Try
            actQuellApplikation = quellApplikation
            actZielApplikation = zielApplikation

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after every listed object type has been processed. Declining the rights
    ''' prompt or any failure in doImportDaten leaves the function early and returns False, and
    ''' types already imported stay written.
    ''' </summary>
    Public Overloads Function importDatenordner(ByVal fortschritt As ClassFortschritt, ByVal inklSystemObjekte As Boolean, ByVal protokollInfo As String, Optional ByVal ausschlussObjektliste As String = "", Optional ByVal flagBesitzerVomVater As Boolean = True, Optional ByVal besitzerAusQuelleÜbernehmen As Boolean = False, Optional ByVal autowerteBefüllen As Boolean = False, Optional ByVal objekttypÜberschreiben As Boolean = False, Optional ByVal idsBeiNeuenDatensätzenÜbernehmen As Boolean = False, Optional ByVal nurObjekte As String = "") As Boolean
        Dim result As Boolean = False
        Try
            Dim datensatzTemp As ClassDbRecord
            Dim datensatzListe As ClassDbRecordList
            Dim objDefDatenordner As ClassObjektDefinition
            Dim objDefImport As ClassObjektDefinition
            Dim vondefID As String
            Dim abgleichVerlauf As Integer
            Dim filter As String
            ' The history limit of the target's user data folder is read once and later passed to
            ' updateProtokoll for every saved record.
            abgleichVerlauf = getMaxHistorie(actZielApplikation.actDatenordnerBenutzer)
            ' The filter decides which object types take part: system objects only if
            ' inklSystemObjekte is set, minus ausschlussObjektliste, restricted to nurObjekte when
            ' it is given.
            filter = getImportObjektFilter(actQuellApplikation, inklSystemObjekte, ausschlussObjektliste, False, nurObjekte)
            ' Sorting by import_order and then by name fixes the order in which types are
            ' imported; deleteAuswahl.alle includes entries of every deletion state.
            datensatzListe = actQuellApplikation.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", filter, "import_order, name", 0, False, deleteAuswahl.alle)
            If Not datensatzListe Is Nothing Then
                For Each datensatzTemp In datensatzListe
                    vondefID = nzStr(datensatzTemp.getValue("system_ID", True))
                    objDefDatenordner = actQuellApplikation.getObjektDefinition(vondefID, True)
                    ' Missing open rights only prompt the user: answering Yes goes on and still
                    ' imports this type, answering No ends the whole import with False.
                    If Not actQuellApplikation.getRechtÖffnen(objDefDatenordner) Then
                        If aBMsgBoxX("Sie besitzen nicht die nötigen Rechte um '{Info1}' zu importieren! Wollen Sie fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", objDefDatenordner.actBezeichnung, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                            Exit Function
                        End If
                    End If
                    objDefImport = actZielApplikation.getObjektDefinition(vondefID, True)
                    ' Types with no definition in the target are skipped without a message. The
                    ' target's main-group definition becomes the definition used to look up
                    ' existing target records.
                    If Not objDefImport Is Nothing Then
                        If Not doImportDaten(objDefDatenordner, objDefImport.actHauptGruppe, fortschritt, protokollInfo, flagBesitzerVomVater, besitzerAusQuelleÜbernehmen, autowerteBefüllen, objekttypÜberschreiben, idsBeiNeuenDatensätzenÜbernehmen, abgleichVerlauf) Then Exit Function
                    End If

                Next
            End If

            result = True
            fortschritt.update(0, "Daten erfolgreich importiert", 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Imports one object type. It returns True not only on success but also when the target lacks
    ''' the insert right or no source record is pending, so the caller moves on. It returns False on
    ''' a missing definition, a stream error, a cancel from the progress display, or a failed load,
    ''' lookup, save or status reset.
    ''' </summary>
    Private Function doImportDaten(ByVal vonDef As ClassObjektDefinition, ByVal suchDef As ClassObjektDefinition, ByVal fortschritt As ClassFortschritt, ByVal protokollInfo As String, ByVal flagBesitzerVomVater As Boolean, ByVal besitzerAusQuelleÜbernehmen As Boolean, ByVal autowerteBefüllen As Boolean, ByVal objekttypÜberschreiben As Boolean, ByVal idsBeiNeuenDatensätzenÜbernehmen As Boolean, ByVal maxProtokollHistorie As Integer) As Boolean
        Dim result As Boolean = False
        Dim stream As ClassObjektRecordStreamer
        Dim recordVon As ClassObjektRecord = Nothing
        Dim recordNach As ClassObjektRecord = Nothing
        Dim anzahl As Integer
        Dim zaehler As Integer
        Dim protokoll As ClassProtokollDatensatz
        Try
            Dim flagCopy As Boolean
            Dim copyWert As Object
            Dim flagAbbruch As Boolean
            Dim protokollText As String
            Dim suchDefVonId As String
            Dim zugeordneteObjektId As String
            Dim sonderimportIDs As Collection  '' alter kram
            Dim destObjektId As String
            Dim destBenutzerGruppe As String

            Dim suchFilter As String
            Dim objektzuordnungen_Def As ClassObjektDefinition
            Dim benutzergruppen_Def As ClassObjektDefinition
            Dim importZuordnungsStatus As ModulObjTypConst.typImportStatus
            Dim vaterFeld As String
            Dim objDefImport As ClassObjektDefinition
            Dim destObjDef As ClassObjektDefinition
            Dim typDestObjDef As ClassObjektDefinition
            Dim tempValue As Object
            Dim eigenschaft As ClassObjektEigenschaft
            Dim eigenschaftzuweisung As ClassObjektEigenschaft
            ' The object-type list definition is also the mapping table that getObjektZuordnung
            ' reads to translate source type IDs into target type IDs.
            objektzuordnungen_Def = actQuellApplikation.getObjektDefinition(ModulObjTypConst.IDObjektObjekte, True)
            If objektzuordnungen_Def Is Nothing Then Exit Function

            suchDefVonId = vonDef.actIDObjekt

            ' When a mapping exists the target type is looked up under the mapped ID, so source
            ' type A mapped to B writes into target type B; without one the source ID is used as
            ' is.
            zugeordneteObjektId = getObjektZuordnung(actQuellApplikation, objektzuordnungen_Def, suchDefVonId)
            If zugeordneteObjektId <> "" Then
                suchDefVonId = zugeordneteObjektId
            End If
            destObjDef = actZielApplikation.getObjektDefinition(suchDefVonId, True)
            If destObjDef Is Nothing Then Exit Function
            ' The type-level definition is kept because destObjDef is replaced per record in the
            ' update branch and must be restored at the start of each record.
            typDestObjDef = destObjDef
            ' The insert right is checked once for the whole type, so without it even pending
            ' updates of this type are not imported.
            If Not actZielApplikation.getRechtEinfügen(destObjDef) Then
                result = True
                Exit Function
            End If
            ' The enum values are written into the SQL as their numbers, for example
            ' "system_ImportStatus IN (1, 2)" if those were their values.
            suchFilter = "system_ImportStatus IN (" & ModulObjTypConst.typImportStatus.aktualisieren & ", " & ModulObjTypConst.typImportStatus.neuEinfügen & ")"
            ' This count only serves the early exit; the streamer's own count below drives the
            ' progress display.
            anzahl = actQuellApplikation.getCount(vonDef, suchFilter, deleteAuswahl.alle, "")
            If anzahl = 0 Then
                result = True
                Exit Function
            End If
            ' Definition loaded by a fixed ID whose mapping table translates source owner group
            ' IDs into target owner group IDs.
            benutzergruppen_Def = actQuellApplikation.getObjektDefinition("43957381", True)

            sonderimportIDs = vonDef.getDefaultEigenschaften
            ' Records are read in batches of 1000; the system_changes column must be loaded
            ' because the change log built from it decides which fields are copied.
            stream = New ClassObjektRecordStreamer(actQuellApplikation, vonDef, suchFilter, "*, system_changes", 1000, deleteAuswahl.alle, False)
            anzahl = stream.count()
            fortschritt.setCount(anzahl)
            Do
                ' nextRecord fills recordVon. End of data leaves the loop, a stream error aborts
                ' with False, and any other result is handled as a record.
                Select Case stream.nextRecord(recordVon)
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Function
                    Case Else
                        zaehler = zaehler + 1
                        destObjDef = typDestObjDef
                        ' A False from the progress update is taken as a cancel and ends the
                        ' import with False.
                        If Not fortschritt.update(zaehler, destObjDef.actBezeichnung & ": " & zaehler & "/" & anzahl, 0) Then
                            Exit Function
                        End If
                        importZuordnungsStatus = recordVon.getValue("system_ImportStatus")
                        'neues Objekt anlegen
                        'oder vorhandenes Objekt ändern
                        '' vorhandenes Objekt anhand import_DestID suchen
                        destObjektId = nzStr(recordVon.getValue("system_ImportDestID"))
                        ' New inserts skip the lookup; all other statuses load the target record
                        ' by system_ImportDestID, and a failed load aborts the whole import.
                        If importZuordnungsStatus = ModulObjTypConst.typImportStatus.neuEinfügen Then
                            recordNach = Nothing
                        ElseIf Not actZielApplikation.loadRecord(recordNach, suchDef, "*, system_changes", destObjektId, False, ModulObjTypConst.deleteAuswahl.alle) Then
                            Exit Function
                        End If
                        If recordNach Is Nothing Then
                            ' An update whose target record no longer exists is skipped and not
                            ' turned into an insert; the source keeps its status.
                            If importZuordnungsStatus = ModulObjTypConst.typImportStatus.aktualisieren Then
                                Continue Do
                            End If
                            recordNach = newObjektRecord(actZielApplikation, destObjDef, "", deleteAuswahl.alle, "*", True, True)

                            ' Keeps the source instance ID on the new record, both in the
                            ' underlying database row and on the object record.
                            If idsBeiNeuenDatensätzenÜbernehmen Then
                                recordNach.actRecord.actRecord.setValue("system_ID", recordVon.actIDInstanz, True)
                                recordNach.actIDInstanz = recordVon.actIDInstanz
                            End If

                            'Usergroup checken: Zuordnung etc
                            destBenutzerGruppe = ""
                            vaterFeld = ""
                            'vaterfeld beim user abfragen
                            raiseGetUserVaterfeld(recordVon, vaterFeld)
                            ' A parent field given by a handler wins; an empty answer falls back
                            ' to the definition's own parent field.
                            If vaterFeld = "" Then vaterFeld = vonDef.actVaterFeld
                            ' The owner is inherited from the parent only when that is wanted and
                            ' the source owner is not to be taken over instead.
                            If vaterFeld <> "" And flagBesitzerVomVater And Not besitzerAusQuelleÜbernehmen Then
                                ' getDestVater translates the source parent reference into the
                                ' parent's target ID; destObjektId is reused here and no longer
                                ' holds the import destination.
                                destObjektId = getDestVater(actQuellApplikation, vonDef, nzStr(recordVon.getValue(vaterFeld)), vaterFeld)
                                If destObjektId <> "" Then
                                    tempValue = Nothing

                                    eigenschaft = destObjDef.findEigenschaft(vaterFeld, True)

                                    objDefImport = eigenschaft.getUnterObjektDefinition(Nothing)
                                    ' The parent's owner group is read from the target table of
                                    ' the parent field's sub-object definition. A failed lookup
                                    ' aborts the import, while an empty owner falls through to the
                                    ' source owner below.
                                    If actZielApplikation.dlookup(objDefImport, "system_IDUserGroupOwner", destObjektId, tempValue, Nothing) Then
                                        If nzStr(tempValue) <> "" Then
                                            destBenutzerGruppe = nzStr(tempValue)
                                        End If
                                    Else
                                        Exit Function
                                    End If
                                End If

                            End If
                            'sonst besitzer verwenden
                            If destBenutzerGruppe = "" Then
                                destBenutzerGruppe = nzStr(recordVon.getValue("system_IDUserGroupOwner"))
                                destObjektId = getObjektZuordnung(actQuellApplikation, benutzergruppen_Def, destBenutzerGruppe)
                                If destObjektId <> "" Then
                                    destBenutzerGruppe = destObjektId
                                End If
                            End If
                            recordNach.setValue("system_IDUserGroupOwner", destBenutzerGruppe, True)
                        Else
                            ' An existing record may belong to a different definition than the
                            ' type-level one, so its own definition is used for rights, field
                            ' lookup and the type check. Records without one or without the change
                            ' right are skipped and keep their source status.
                            destObjDef = recordNach.actDefinition
                            If destObjDef Is Nothing Then Continue Do
                            If Not actZielApplikation.getRechtÄndern(destObjDef) Then Continue Do
                            ' The target record's type is changed to the source record's mapped
                            ' type only when both types belong to the same main group, so a record
                            ' never moves into a different main group.
                            If objekttypÜberschreiben Then
                                suchDefVonId = recordVon.actDefinition.actIDObjekt
                                zugeordneteObjektId = getObjektZuordnung(actQuellApplikation, objektzuordnungen_Def, suchDefVonId)
                                If zugeordneteObjektId <> "" Then suchDefVonId = zugeordneteObjektId
                                If suchDefVonId <> destObjDef.actIDObjekt Then
                                    objDefImport = actZielApplikation.getObjektDefinition(suchDefVonId, True)
                                    If Not objDefImport Is Nothing AndAlso objDefImport.actIDHauptGruppe = destObjDef.actIDHauptGruppe Then
                                        recordNach.setValue("system_idObject", suchDefVonId, True)

                                        recordNach.actDefinition = objDefImport

                                    End If

                                End If
                            End If
                            ' Clearing the deletion date restores a target record that had been
                            ' deleted, because the lookup above includes deleted records.
                            recordNach.setValue("system_delete_at", Nothing, True)
                            ' Without this option an existing record keeps its current target
                            ' owner; with it the source owner, mapped when possible, replaces it.
                            If besitzerAusQuelleÜbernehmen Then
                                'urspünglichen user laden
                                destBenutzerGruppe = nzStr(recordVon.getValue("system_IDUserGroupOwner"))
                                zugeordneteObjektId = getObjektZuordnung(actQuellApplikation, benutzergruppen_Def, destBenutzerGruppe)
                                If zugeordneteObjektId <> "" Then
                                    destBenutzerGruppe = zugeordneteObjektId
                                End If
                                recordNach.setValue("system_IDUserGroupOwner", destBenutzerGruppe, True)
                            End If
                        End If
                        ' Change user and info are set before the beforeCopyRecord event, so its
                        ' handlers already see them on recordNach.
                        recordNach.setValue("system_last_change_IDUser", actZielApplikation.actIDBenutzer, True)
                        recordNach.setValue("system_last_change_info", protokollInfo, True)
                        flagAbbruch = False

                        RaiseEvent beforeCopyRecord(recordVon, recordNach, flagAbbruch)
                        ' A record vetoed here is neither saved nor reset to keineAktion, so it
                        ' remains pending in the source for the next run.
                        If flagAbbruch Then Continue Do

                        protokollText = nzStr(recordVon.actRecord.getValue("system_changes", True))
                        ' The change log of the source record lists the columns that changed; only
                        ' those fields are copied, which keeps unchanged target values as they
                        ' are.
                        protokoll = New ClassProtokollDatensatz(recordVon.actDefinition.actTableName, protokollText)

                        For Each eigenschaft In sonderimportIDs
                            ' Standard system fields and properties of the plain Eigenschaft type
                            ' are never copied by this loop.
                            If Not eigenschaft.actIsStandardSystemFeld And eigenschaft.actTyp <> ModulObjTypConst.eigenschaftTyp.Eigenschaft Then
                                ' A field is copied only if its column appears in the change log,
                                ' or if it has an auto value and autowerteBefüllen is set. For
                                ' example, an unchanged field without an auto value is skipped.
                                If protokoll.findFeld(eigenschaft.actGebundenAn) Is Nothing AndAlso Not (eigenschaft.actIDAutoValue <> "" And autowerteBefüllen) Then Continue For
                                flagCopy = True
                                ' flagCopy starts as True, so a field is copied unless a handler
                                ' clears it.
                                RaiseEvent checkCopyFeld(eigenschaft, recordNach, recordVon, flagCopy)
                                If flagCopy Then
                                    copyWert = recordVon.getValue(eigenschaft)
                                    ' The target field is found by the source field's bound column
                                    ' name; when the target has no such column the field is
                                    ' dropped.
                                    eigenschaftzuweisung = destObjDef.findEigenschaft(eigenschaft.actGebundenAn, True)
                                    If Not eigenschaftzuweisung Is Nothing Then
                                        ' A value that cannot be converted to the target field's
                                        ' user datatype skips only this field, not the record.
                                        If Not konvertData(copyWert, eigenschaftzuweisung.actDatentypUser, copyWert) Then Continue For
                                        ' References to other objects are translated through the
                                        ' mapping of the referenced definition; an unmapped
                                        ' reference keeps the source value.
                                        If eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                                            objDefImport = eigenschaft.getUnterObjektDefinition(Nothing)
                                            If Not isNull(copyWert, eigenschaft.actDatentypUser) Then
                                                'copywert muss die destid der orfg datenbank sein

                                                zugeordneteObjektId = getObjektZuordnung(actQuellApplikation, objDefImport, nzStr(copyWert))
                                                If zugeordneteObjektId <> "" Then copyWert = zugeordneteObjektId
                                            End If
                                        ElseIf eigenschaft.actIDAutoValue <> "" And autowerteBefüllen Then
                                            'AutowertSelektion
                                            If isNull(recordNach.getValue(eigenschaftzuweisung), eigenschaftzuweisung.actDatentypUser) Then

                                                If isNull(copyWert, eigenschaftzuweisung.actDatentypUser) Then

                                                    copyWert = actZielApplikation.getNextAutoValue(recordNach.actDefinition.actIDObjekt, eigenschaftzuweisung.actIDAutoValue, eigenschaftzuweisung.actGebundenAn, eigenschaftzuweisung.actDatentypDb)
                                                End If
                                            Else
                                                copyWert = recordNach.getValue(eigenschaftzuweisung)
                                            End If
                                        End If
                                        recordNach.setValue(eigenschaftzuweisung, copyWert, False)
                                    End If
                                End If
                            End If
                        Next
                        flagAbbruch = False
                        ' This is the last chance to veto; as with beforeCopyRecord, a skipped
                        ' record stays pending in the source.
                        RaiseEvent beforeUpdate(recordNach, flagAbbruch)
                        If flagAbbruch Then Continue Do
                        ' The target's change history is updated before saving and limited to the
                        ' history length read in importDatenordner.
                        recordNach.updateProtokoll(maxProtokollHistorie, protokollInfo, Nothing)

                        If Not recordNach.update(protokollInfo, True, False, False, False) Then Exit Function
                        ' Setting the source record to keineAktion with the import time and the
                        ' target instance ID removes it from the pending filter. A failure here
                        ' aborts after the target record has already been saved.
                        If Not setZuordnung(recordVon, Now, recordNach.actIDInstanz, ModulObjTypConst.typImportStatus.keineAktion, Nothing) Then Exit Function

                End Select
            Loop

            ' The progress display is reset only on the success path; early exits leave it as it
            ' was.
            fortschritt.reset()
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies the archive file of every document record from the source archive root to the same
    ''' relative path under the target archive root. Only files present on the source server are
    ''' copied, while records without a file still count toward the progress. A failed download or
    ''' local copy ends the function with False.
    ''' </summary>
    Public Function importDokumente(ByVal fortschritt As ClassFortschritt, ByVal protokollInfo As String, Optional ByVal backupFallsVorhanden As Boolean = True) As Boolean
        Dim result As Boolean = False
        Try
            Dim quellDef As ClassObjektDefinition
            Dim stream As ClassObjektRecordStreamer
            Dim ergFNext As ClassRecordStreamer.ergNext
            Dim recordTemp As ClassObjektRecord = Nothing
            Dim ppfadDoc As String
            Dim dokvonServerPfad2, dokZielServerpfad As String
            Dim dokvonPfad, dokNachPfad As String

            Dim anzahl As Integer = 0
            Dim zaehler As Integer = 0
            Dim nachDateiName As String
            Dim vonHauptOrder As String
            Dim nachHauptOrder As String
            quellDef = actQuellApplikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If quellDef Is Nothing Then Exit Function
            vonHauptOrder = actQuellApplikation.getArchivHauptordner
            nachHauptOrder = actZielApplikation.getArchivHauptordner
            ppfadDoc = "Dateninfo"
            ' Only the Dateninfo column is loaded, in batches of 500; its value is the file's path
            ' relative to the archive root.
            stream = New ClassObjektRecordStreamer(actQuellApplikation, quellDef, "", ppfadDoc, 500, deleteAuswahl.alle, False)
            If stream Is Nothing Then Exit Function
            anzahl = stream.count
            fortschritt.setCount(anzahl)
            Do
                ergFNext = stream.nextRecord(recordTemp)
                Select Case ergFNext
                    ' The empty case lets a record fall through to the code after the Select; only
                    ' end of data and an error leave the loop or the function.
                    Case ClassRecordStreamer.ergNext.ergDatensatz

                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Function
                End Select
                zaehler = zaehler + 1
                If Not fortschritt.update(zaehler, "Dokumente kopieren: " & zaehler & "/" & anzahl, 0) Then Exit Function
                nachDateiName = nzStr(recordTemp.getValue(ppfadDoc))
                ' Both server paths are built by joining the archive root and the relative path
                ' with a backslash, so the relative part is the same on both sides.
                dokvonServerPfad2 = vonHauptOrder & "\" & nachDateiName
                dokZielServerpfad = nachHauptOrder & "\" & nachDateiName
                'datei downloaden, uploaden
                If actQuellApplikation.existDateiServer(dokvonServerPfad2) Then
                    ' An existing target file is renamed to the same path with its extension
                    ' replaced by .bak before it is overwritten, for example "docs\a.pdf" becomes
                    ' "docs\a.bak"; a name without an extension simply gets ".bak" added.
                    If actZielApplikation.existDateiServer(dokZielServerpfad) And backupFallsVorhanden Then
                        'letzte backupdatei ersetzen

                        actZielApplikation.renameFileServer(dokZielServerpfad, If(getExtension(dokZielServerpfad) = "", dokZielServerpfad, cutExtension(dokZielServerpfad)) & ".bak", True)

                    End If

                    ' The source file is fetched to a local path; an empty return value counts as
                    ' a failed download and ends the function with False.
                    dokvonPfad = actQuellApplikation.downloadFileSync(dokvonServerPfad2, Nothing, True)
                    If dokvonPfad = "" Then Exit Function
                    ' The file is copied onto the local counterpart of the target server path and
                    ' then uploaded from there.
                    dokNachPfad = actZielApplikation.serverToLocalPfad(dokZielServerpfad)
                    If Not copyFile(dokvonPfad, dokNachPfad, True) Then Exit Function

                    actZielApplikation.uploadFileSync(dokNachPfad, Nothing, True)

                End If

            Loop

            fortschritt.reset()
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes the record and candidate properties to the handlers and returns their selection
    ''' strings through the ByRef parameters; handler exceptions are shown and not rethrown.
    ''' </summary>
    Public Sub raiseGetUserAbgleichSelektion(ByVal record As ClassObjektRecord, ByVal abgleichEigenschaften As Collection, ByRef abgleichSelektion As String, ByRef selImportZuordnung As String)
        Try
            RaiseEvent getUserAbgleichSelektion(record, abgleichEigenschaften, abgleichSelektion, selImportZuordnung)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Handlers always receive a collection. A caller's Nothing is replaced only when the handlers
    ''' add at least one entry, otherwise it stays Nothing. A collection passed in is handed over as
    ''' the same object, so entries the handlers add appear in it directly.
    ''' </summary>
    Public Sub raiseGetUserAbgleichEigenschaften(ByVal def As ClassObjektDefinition, ByRef abgleichEigenschaften As Collection)
        Try
            Dim eigenschaften As Collection
            If abgleichEigenschaften Is Nothing Then
                eigenschaften = New Collection
            Else
                eigenschaften = abgleichEigenschaften
            End If
            RaiseEvent getUserAbgleichEigenschaften(def, eigenschaften)
            If eigenschaften.Count > 0 Then abgleichEigenschaften = eigenschaften
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The incoming importStatus is not reset before the event, so a value the caller passes in
    ''' counts as an answer. Only undefiniert after the handlers triggers the default: keineAktion
    ''' for address root objects and system application definitions, aktualisieren for everything
    ''' else.
    ''' </summary>
    Public Sub raiseGetImportStatus(ByVal def As ClassObjektDefinition, ByVal importDestID As String, ByRef importStatus As ModulObjTypConst.typImportStatus)
        Try
            RaiseEvent getImportStatus(def, importDestID, importStatus)
            If importStatus = ModulObjTypConst.typImportStatus.undefiniert Then
                If def.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen Or def.actIDApplikation = ModulObjTypConst.IDApplikationSystem Then
                    importStatus = ModulObjTypConst.typImportStatus.keineAktion
                Else
                    importStatus = ModulObjTypConst.typImportStatus.aktualisieren
                End If

            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The value passed in by the caller is always discarded; the result is either a handler's
    ''' answer or the definition's own compare range.
    ''' </summary>
    Public Sub raiseGetAbgleichBereich(ByVal def As ClassObjektDefinition, ByRef abgleichBereich As ModulObjTypConst.typAbgleichBereich)
        Try
            ' undefiniert marks "no answer". Any other value set by a handler overrides the
            ' definition's default.
            abgleichBereich = ModulObjTypConst.typAbgleichBereich.undefiniert
            RaiseEvent getAbgleichBereich(def, abgleichBereich)
            If abgleichBereich = ModulObjTypConst.typAbgleichBereich.undefiniert Then
                abgleichBereich = def.actAbgleichBereich
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets handlers choose the parent field for a record; an empty result makes doImportDaten fall
    ''' back to the definition's parent field.
    ''' </summary>
    Public Sub raiseGetUserVaterfeld(ByVal record As ClassObjektRecord, ByRef vaterFeld As String)
        Try
            RaiseEvent getUserVaterFeld(record, vaterFeld)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Hands the record and the caller's criteria collection to the handlers, which may fill or
    ''' replace it through the ByRef parameter.
    ''' </summary>
    Public Sub raiseGetSelektionZielListe(ByVal record As ClassObjektRecord, ByRef selKrits As Collection)
        Try
            RaiseEvent getSelektionZielliste(record, selKrits)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets handlers supply or change an extra selection for a definition's temporary data through
    ''' the ByRef string; errors are shown, not rethrown.
    ''' </summary>
    Public Sub raiseGetZusatzSelektionTempDaten(ByVal def As ClassObjektDefinition, ByRef selektion As String)
        Try
            RaiseEvent getZusatzSelektionTempDaten(def, selektion)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
