' Copies database records into new records with fresh IDs, can follow real relations recursively,
' and redirects object references between the copies. ClassCopyRecord keeps each copy in
' actRecords under "table/ID", once with the original's ID and, once written, with the copy's own
' ID. This stops repeated copies and lets references be remapped. copyDatensätze and copyDatensatz
' call each other for related records. updateObjectFields has to run afterwards on the same
' instance to fix references to records that were copied later.
Option Compare Text
Option Explicit On
Option Strict On
Imports elteTra
Public Class ClassCopyRecord

    Private actApplikation As ClassDatenordnerBenutzerServer
    ''' <summary>
    ''' Each key is the table name, "/" and a system_ID; the same ClassDbRecord can sit under two
    ''' keys.
    ''' </summary>
    Private actRecords As New Collection

    Public Sub New(ByVal applikation As ClassDatenordnerBenutzerServer)

        Try
            actApplikation = applikation
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Makes a second pass over all copies. An Object field that still points at an original whose
    ''' copy now exists gets that copy's ID, and the row is written back. Each copy is in the
    ''' collection twice, so it is visited twice. On the second visit the field already holds the
    ''' new ID, findRecord returns that same copy and newID equals bezugID, so nothing is written.
    ''' Returns False if a field list is missing or an update fails.
    ''' </summary>
    Public Function updateObjectFields() As Boolean
        updateObjectFields = False

        Try

            With Me.actApplikation.actDatenordnerZugriffServer
                Dim DbZeile As ClassDbRecord
                For Each DbZeile In actRecords
                    Dim datenZeileUTCGeändert As Boolean = False  ' ist gesetzt, wenn die Datenzeile verändert wurde zum Zweck des Update
                    Dim idObjekt As String = ModulDatentypenSystem.nzStr(DbZeile.getValue("system_idObject"))
                    Dim objektDefinition As ClassObjektDefinition = .getObjektDefinition(idObjekt)
                    Dim objektFelder As Collection = objektDefinition.actEigenschaften.getDefaultEigenschaften
                    If objektFelder Is Nothing Then Exit Function

                    For Each objektFeld As ClassObjektEigenschaft In objektFelder
                        ' Relations, the ID column and standard system fields are not references
                        ' to remap.
                        If objektFeld.actTyp <> ModulObjTypConst.eigenschaftTyp.relation And objektFeld.actGebundenAn <> "system_ID" And objektFeld.actIsStandardSystemFeld = False Then
                            If objektFeld.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                                Dim bezugID As String = ModulDatentypenSystem.nzStr(DbZeile.getValue(objektFeld.actGebundenAn))
                                If bezugID <> "" Then
                                    Dim protocolID As String = objektFeld.getUnterObjektDefinition(Nothing).actTableName & "/" & bezugID
                                    ' Only references to records copied on this instance are
                                    ' found; all others keep pointing at the original target.
                                    Dim bezugZeile As ClassDbRecord = Me.findRecord(protocolID)
                                    If bezugZeile IsNot Nothing Then
                                        Dim newID As String = ModulDatentypenSystem.nzStr(bezugZeile.getValue("system_ID"))
                                        If newID <> bezugID Then
                                            DbZeile.setValue(objektFeld.actGebundenAn, newID)
                                            datenZeileUTCGeändert = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If datenZeileUTCGeändert Then
                        If .actDbInterface.update(objektDefinition.actTableName, "system_ID", DbZeile, , False) = False Then Exit Function
                    End If
                Next 'zeile

            End With 'datenordnerZugriffServer
            updateObjectFields = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Copies each active row of def's table that matches selektion. Without the open right on def,
    ''' the method returns True and copies nothing.
    ''' </summary>
    Public Function copyDatensätze(ByVal applikation As ClassDatenordnerBenutzerServer, ByVal def As ClassObjektDefinition, _
                                   ByVal selektion As String, _
                                   ByVal inclUnterDatensätzen As Boolean) As Boolean

        Dim recordList As ClassDbRecordList
        copyDatensätze = False

        Try

            If applikation.getRechtÖffnen(def) = False Then
                Return True
            End If

            With applikation.actDatenordnerZugriffServer
                selektion = ModulSql.appendBedingung(selektion, applikation.getObjektSelektionx(def, ModulObjTypConst.deleteAuswahl.nurAktive))
                recordList = .actDbInterface.loadRecords(def.actTableName, selektion, "*")

                If recordList Is Nothing Then Exit Function

                For Each DbZeile As ClassDbRecord In recordList
                    Dim idObjekt As String = ModulDatentypenSystem.nzStr(DbZeile.getValue("system_idObject"))
                    ' Each row is copied under its own definition taken from system_idObject, not
                    ' under the def that was passed in, and the open right is checked again for
                    ' it.
                    def = .getObjektDefinition(idObjekt)
                    If def IsNot Nothing Then
                        If applikation.getRechtÖffnen(def) Then
                            ' A failed copy of one row stops the loop and returns False. Rows
                            ' copied before it stay written.
                            If copyDatensatz(applikation, def, DbZeile, inclUnterDatensätzen) Is Nothing Then Exit Function
                        End If
                    End If
                Next 'DbZeile
            End With

            copyDatensätze = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns Nothing for an empty key or for a key not present in actRecords.
    ''' </summary>
    Private Function findRecord(ByVal recordKey As String) As ClassDbRecord
        findRecord = Nothing

        Try
            If recordKey = "" Then Exit Function

            If actRecords.Contains(recordKey) = False Then Exit Function

            findRecord = CType(actRecords(recordKey), ClassDbRecord)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the copy of orgZeile. If this instance already copied it, the earlier copy is
    ''' reused, so a record reached through several relations or a cycle is copied only once.
    ''' Records still marked actIstNeu give Nothing.
    ''' </summary>
    Public Function copyDatensatz(ByVal applikation As ClassDatenordnerBenutzerServer, ByVal def As ClassObjektDefinition, _
                                  ByVal orgZeile As ClassDbRecord, _
                                  ByVal inclRelationen As Boolean, Optional ByVal protokollInfo As String = "Kopie") As ClassDbRecord

        Dim neueZeile As ClassDbRecord
        Dim protocolID As String
        Dim orgZeileID As String
        Dim unterdef As ClassObjektDefinition

        copyDatensatz = Nothing

        Try
            If orgZeile.actIstNeu Then Exit Function

            orgZeileID = ModulDatentypenSystem.nzStr(orgZeile.getValue("system_ID"))
            protocolID = def.actTableName & "/" & orgZeileID

            copyDatensatz = Me.findRecord(protocolID)
            If copyDatensatz IsNot Nothing Then Exit Function

            neueZeile = New ClassDbRecord(True)

            If neueZeile Is Nothing Then Exit Function

            neueZeile.setValue("system_ID", ModulSystem.newGUID)
            neueZeile.setValue("system_idObject", def.actIDObjekt)
            neueZeile.setValue("system_IDUserGroupOwner", orgZeile.getValue("system_IDUserGroupOwner"))
            neueZeile.setValue("system_last_change_info", protokollInfo)

            ' The copy is registered under the original's key before its fields and relations are
            ' copied, so a recursive call that reaches the same original returns this copy.
            Me.actRecords.Add(neueZeile, protocolID)

            Dim objektFelder As Collection = def.actEigenschaften.getDefaultEigenschaften
            If objektFelder Is Nothing Then Exit Function

            For Each objektFeld As ClassObjektEigenschaft In objektFelder
                If objektFeld.actTyp <> ModulObjTypConst.eigenschaftTyp.relation And objektFeld.actGebundenAn <> "system_ID" And objektFeld.actIsStandardSystemFeld = False Then
                    Dim newValue As Object = orgZeile.getValue(objektFeld.actGebundenAn)

                    ' If the target was already copied, for example key "T/42" maps to a copy with
                    ' system_ID G, the new field gets G. Otherwise it keeps 42 until
                    ' updateObjectFields runs.
                    If objektFeld.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Then
                        'Platzhalter kopieren
                        Dim bezugID As String = ModulDatentypenSystem.nzStr(orgZeile.getValue(objektFeld.actGebundenAn))
                        If bezugID <> "" Then
                            protocolID = objektFeld.getUnterObjektDefinition(Nothing).actTableName & "/" & bezugID
                            Dim bezugZeile As ClassDbRecord = Me.findRecord(protocolID)
                            If bezugZeile IsNot Nothing Then
                                newValue = bezugZeile.getValue("system_ID")
                            End If
                        End If
                    End If
                    neueZeile.setValue(objektFeld.actGebundenAn, newValue)
                End If
            Next

            If applikation.actDatenordnerZugriffServer.actDbInterface.update(def.actTableName, "system_ID", neueZeile) = False Then Exit Function

            protocolID = def.actTableName & "/" & ModulDatentypenSystem.nzStr(neueZeile.getValue("system_ID"))
            ' The second key, built from the new ID, lets updateObjectFields find this copy when a
            ' field already holds that new ID.
            Me.actRecords.Add(neueZeile, protocolID)
            Dim relSel As String

            If inclRelationen Then
                For Each objektFeld As ClassObjektEigenschaft In objektFelder
                    If objektFeld.actTyp = ModulObjTypConst.eigenschaftTyp.relation Then
                        unterdef = objektFeld.getUnterObjektDefinition(Nothing)
                        ' Only real relations are followed, and never into the documents object.
                        If objektFeld.istEchteRelation AndAlso unterdef.actIDObjekt <> ModulObjTypConst.IDObjektDokumente Then
                            ' The relation condition is built from the original's ID, so the
                            ' original's children are copied, each with its own relations.
                            relSel = objektFeld.getRelationSelektion(orgZeileID)
                            If copyDatensätze(applikation, unterdef, relSel, True) = False Then Exit Function
                        End If
                    End If
                Next
            End If

            copyDatensatz = neueZeile

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try


    End Function
End Class
