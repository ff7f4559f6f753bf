' Shows the records related to one parent record as a tree node, and loads its children only when
' the node expands. Expanding starts a BackgroundWorker that loads one of two things off the UI
' thread. If the sub-object definition has a group field, it loads the distinct group values.
' Otherwise it loads the short-info fields of every related record. When the worker completes,
' either group nodes or record nodes are built and the header count is refreshed. Collapsing frees
' all children, so the next expand reloads them. getGruppe, getDatensatz and insertDatensatz add
' single entries, expanding the node manually and flagging it incomplete when it was collapsed.
Option Compare Text
Option Strict Off
Option Explicit On
Imports elteTra
Imports dalteVio
Imports System.Collections.Generic
Imports System.Windows

Public Class ClassRelationTV
    Inherits ClassEintragTV

    ''' <summary>
    ''' The relation property this node represents; its sub-object definition drives the icon, the
    ''' selection strings and the loaded fields.
    ''' </summary>
    Public actEigenschaft As ClassObjektEigenschaft

    ''' <summary>
    ''' Set when getGruppe or getDatensatz expand the node only to insert single entries, so the
    ''' children are not the full loaded list; cleared again by a full fill or a collapse.
    ''' </summary>
    Public actIsUnvollständig As Boolean = False
    ''' <summary>
    ''' Count shown in the header. -1 means unknown and is left unchanged by updateAnzahl;
    ''' insertListenEinträge overwrites it with the loaded count.
    ''' </summary>
    Public actAnzahl As Integer
    ''' <summary>
    ''' Property of the sub-records used for grouping; Nothing means the children are a flat list of
    ''' record nodes.
    ''' </summary>
    Public actGruppenEigenschaft As ClassObjektEigenschaft = Nothing
    Public actSchreibschutz As Boolean = False

    ''' <summary>
    ''' A new worker is created for each load. While one is busy, insertDatensätze starts no other;
    ''' the worker is reset to Nothing after a normal completion or an error.
    ''' </summary>
    Private WithEvents actBwExpand As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Record to select after the next fill: handed to its group, or swapped into its list node and
    ''' selected; cleared once the fill is done.
    ''' </summary>
    Public actSelRecord As ClassObjektRecord

    ''' <summary>
    ''' Written on the worker thread in DoWork and read on completion; only one of this and
    ''' actGruppenRecords is filled, depending on grouping.
    ''' </summary>
    Private actRecords As ClassObjektRecordset
    Private actGruppenRecords As ClassDbRecordList

    Private actGruppe As ClassGruppeTV
    Private actSelDatensatz As ClassDatensatzTV

#Region "Init"
    ''' <summary>
    ''' Header text comes from getListeInfo with the given count, and the image from the sub-object
    ''' definition; the last base argument is True only for the documents sub-object type.
    ''' </summary>
    Public Sub New(ByVal datensatzTV As ClassDatensatzTV, ByVal eigenschaft As ClassObjektEigenschaft, ByVal anzahl As Integer)
        MyBase.New(datensatzTV.actRecordNavigation.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText), _
                    typFormularDaten.relation, datensatzTV.actRecordNavigation, _
                    ModulFormularSonstiges.getListeInfo(eigenschaft, anzahl), "", eigenschaft.getUnterObjektDefinition.actBildIndex, True, eigenschaft.actIDUnterobjekt = ModulObjTypConst.IDObjektDokumente)

        ' Needed so getVaterDatensatzTV, and with it every selection and drop, can reach the
        ' owning record.
        Me.actVaterTV = datensatzTV

        Me.actEigenschaft = eigenschaft
        Me.actAnzahl = anzahl

        With eigenschaft.getUnterObjektDefinition
            ' An empty group field means no grouping, so later code takes the flat list path.
            If .actGruppeFeld = "" Then
                Me.actGruppenEigenschaft = Nothing
            Else
                Me.actGruppenEigenschaft = .findEigenschaft(.actGruppeFeld, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' True only if the node is open and its children came from a full load rather than from single
    ''' inserts.
    ''' </summary>
    Public Function isVollständig() As Boolean
        Return Me.IsExpanded And Not Me.actIsUnvollständig
    End Function

    ''' <summary>
    ''' Collapses every record node except ausserEintrag, both direct children and those one level
    ''' down inside group nodes; a collapsed node has no children, so it exits at once.
    ''' </summary>
    Public Sub datensätzeSchliessen(ByVal ausserEintrag As ClassEintragTV)
        Dim eintrag As ClassEintragTV
        Dim datensatzTV As ClassDatensatzTV
        Dim gruppenTV As ClassGruppeTV

        Try
            If Not Me.IsExpanded Then
                Exit Sub
            End If

            For Each eintrag In Me.items
                Select Case eintrag.actTyp
                    Case ClassEintragTV.typFormularDaten.datensatz
                        If Not eintrag Is ausserEintrag Then
                            eintrag.IsExpanded = False
                        End If
                    Case ClassEintragTV.typFormularDaten.gruppe
                        gruppenTV = CType(eintrag, ClassGruppeTV)
                        For Each datensatzTV In gruppenTV.items
                            If Not datensatzTV Is ausserEintrag Then
                                datensatzTV.IsExpanded = False
                            End If
                        Next
                End Select
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the parent only if it is a record node, otherwise Nothing; callers treat Nothing as
    ''' "nothing to load or insert".
    ''' </summary>
    Public Overloads Function getVaterDatensatzTV() As ClassDatensatzTV
        Dim datensatzTV As ClassDatensatzTV = Nothing

        Try
            If Me.actVaterTV Is Nothing Then
            ElseIf Me.actVaterTV.actTyp <> ClassEintragTV.typFormularDaten.datensatz Then
            Else
                datensatzTV = CType(Me.actVaterTV, ClassDatensatzTV)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return datensatzTV
    End Function

    ''' <summary>
    ''' Builds a short-info query for the related records, optionally limited to one group, with its
    ''' fixed conditions hidden from display; returns Nothing when there is no parent record.
    ''' </summary>
    Public Function getNewAbfrage(ByVal gruppeTV As ClassGruppeTV, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.alle) As ClassAbfrage
        Dim abfrage As ClassAbfrage = Nothing

        Try
            Dim objektDefinition As ClassObjektDefinition = actEigenschaft.getUnterObjektDefinition
            Dim selektion As String
            Dim bedingung As ClassBedingung
            Dim gruppenSelektion As String
            Dim vaterDatensatzTV As ClassDatensatzTV = getVaterDatensatzTV()
            If vaterDatensatzTV Is Nothing Then
                Exit Function
            End If

            ' Start from the relation condition for the parent's instance id; with a group, the
            ' group field's equality selection is joined with AND.
            selektion = actEigenschaft.getRelationSelektion(vaterDatensatzTV.actRecord.actIDInstanz)
            If gruppeTV IsNot Nothing And actGruppenEigenschaft IsNot Nothing Then
                gruppenSelektion = ModulSql.getFeldSelektion(actGruppenEigenschaft.actGebundenAn, actGruppenEigenschaft.actDatentypUser, gruppeTV.actGruppenWert, True, actGruppenEigenschaft.actDatentypDb)
                selektion = ModulSql.appendBedingung(selektion, gruppenSelektion, "AND")
            End If

            abfrage = actApplikationUI.actApplikation.newAbfrage(objektDefinition, _
                                                                 ClassAbfrage.abfrageTyp.Selektion, _
                                                                 ClassAbfrage.abfrageAuswahl.NurKurzinfo, , selektion, delAuswahl)

            'die Relation nicht anzeigen
            bedingung = abfrage.actSelektion.actBedingungen.findBedingung(actEigenschaft.actRelationNachFeld)
            ' The relation field is fixed by the parent, so its condition is hidden rather than
            ' removed.
            If bedingung IsNot Nothing Then
                bedingung.actAnzeigen = False
            End If

            If gruppeTV IsNot Nothing And actGruppenEigenschaft IsNot Nothing Then
                ' The group condition is added as a hidden equality, and the query's group field
                ' is cleared.
                bedingung = abfrage.actSelektion.actBedingungen.addBedingung(actGruppenEigenschaft.actGebundenAn) : bedingung.actArt = ClassBedingung.selektionsArt.gleich
                bedingung.actAnzeigen = False

                abfrage.actGruppe = ""
            End If

            ' For group object definitions a visible inequality condition on system_idObject is
            ' added.
            If objektDefinition.actIsGroup Then
                bedingung = abfrage.actSelektion.actBedingungen.addBedingung("system_idObject") : bedingung.actArt = ClassBedingung.selektionsArt.ungleich
                bedingung.actAnzeigen = True
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return abfrage
    End Function

    ''' <summary>
    ''' Same selection string that getNewAbfrage puts into its query, without building a query;
    ''' returns an empty string when there is no parent record.
    ''' </summary>
    Public Function getSelektion(ByVal gruppeTV As ClassGruppeTV) As String
        Dim selektion As String = ""

        Try
            Dim vaterDatensatzTV As ClassDatensatzTV = getVaterDatensatzTV()
            If vaterDatensatzTV Is Nothing Then
                Return selektion
            End If

            Dim gruppenSelektion As String
            If gruppeTV IsNot Nothing And actGruppenEigenschaft IsNot Nothing Then
                gruppenSelektion = ModulSql.getFeldSelektion(actGruppenEigenschaft.actGebundenAn, actGruppenEigenschaft.actDatentypUser, gruppeTV.actGruppenWert, True, actGruppenEigenschaft.actDatentypDb)
            Else
                gruppenSelektion = ""
            End If

            selektion = ModulSql.appendBedingung(actEigenschaft.getRelationSelektion(vaterDatensatzTV.actRecord.actIDInstanz), gruppenSelektion, "AND")
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return selektion
    End Function

    ''' <summary>
    ''' While actIgnoreExpanded is set, expanding the node shows it without starting a load.
    ''' </summary>
    Private Sub ClassRelationTV_Expanded() Handles Me.Expanded
        Try
            If Me.actIgnoreExpanded Then
                Exit Sub
            End If

            insertDatensätze()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Children are freed, so the count in the header stays the only state, and the next expand
    ''' triggers a fresh load.
    ''' </summary>
    Private Sub ClassRelationTV_Collapsed() Handles Me.Collapsed
        Try
            Me.freeSons()
            Me.actIsUnvollständig = False
            updateInfo()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
#End Region

#Region "Datensätze"
    ''' <summary>
    ''' Does nothing for list-entry nodes, while a load is running, or without a parent record.
    ''' </summary>
    Public Sub insertDatensätze()
        Try
            If actTyp = ClassEintragTV.typFormularDaten.listenEintrag Then
                Exit Sub
            End If

            If actBwExpand IsNot Nothing AndAlso actBwExpand.IsBusy Then
                Exit Sub
            End If

            If getVaterDatensatzTV() Is Nothing Then Exit Sub

            ' Assigning the WithEvents field hooks DoWork and RunWorkerCompleted to this new
            ' instance.
            actBwExpand = New System.ComponentModel.BackgroundWorker()
            actBwExpand.RunWorkerAsync()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread and only loads data into fields; the UI nodes are built later in
    ''' RunWorkerCompleted.
    ''' </summary>
    Private Sub actBwExpand_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles actBwExpand.DoWork
        Try
            Dim objektDefinition As ClassObjektDefinition = actEigenschaft.getUnterObjektDefinition
            If objektDefinition Is Nothing Then
                Exit Sub
            End If

            Dim vaterDatensatzTV As ClassDatensatzTV
            Dim felder As String
            Dim selektion As String
            Dim delAuswahl As ModulObjTypConst.deleteAuswahl
            vaterDatensatzTV = getVaterDatensatzTV()
            If vaterDatensatzTV Is Nothing Then
                Exit Sub
            End If

            ' Nothing gives the relation selection without any group restriction.
            selektion = getSelektion(Nothing)

            'gleiche wie beim Vater...
            delAuswahl = vaterDatensatzTV.getDelAuswahl()
            If actGruppenEigenschaft IsNot Nothing Then
                'Gruppen
                felder = "DISTINCT " & actGruppenEigenschaft.actGebundenAn
                ' DISTINCT on the group column yields one row per group value.
                actGruppenRecords = actApplikationUI.actApplikation.loadRecords(objektDefinition.actIDObjekt, felder, selektion, "", 0, True, delAuswahl)
            Else
                'Liste
                felder = ModulObjektEigenschaften.eigenschaftenToFelder(objektDefinition.getKurzinfoEigenschaften, False)
                ' The comma is added only when short-info fields exist, so "name,city" becomes
                ' "name,city,system_delete_at" and an empty list becomes just "system_delete_at".
                If felder <> "" Then
                    felder &= ","
                End If
                felder &= "system_delete_at"
                actRecords = actApplikationUI.actApplikation.loadRecords(objektDefinition, felder, selektion, , 0, True, delAuswahl)
            End If
        Catch ex As Exception
            ' Rethrowing hands the exception to the BackgroundWorker, which reports it as e.Error
            ' in RunWorkerCompleted.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the child nodes from the loaded data. On error, the worker and the selection are
    ''' reset so the next expand can start over.
    ''' </summary>
    Private Sub actBwExpand_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles actBwExpand.RunWorkerCompleted
        Try
            If e.Error IsNot Nothing Then
                ModulMeldung.showError(e.Error)
                actSelRecord = Nothing
                actBwExpand = Nothing
                Exit Sub
            End If

            ' These exits leave actBwExpand set; a finished worker is no longer busy, so
            ' insertDatensätze can still start a new one.
            If actTyp = ClassEintragTV.typFormularDaten.listenEintrag Then
                Exit Sub
            End If

            If actEigenschaft.getUnterObjektDefinition Is Nothing Then
                Exit Sub
            End If

            If actGruppenEigenschaft IsNot Nothing Then
                insertGruppen(actGruppenRecords)
            Else
                insertListenEinträge(actRecords)
            End If

            actSelRecord = Nothing
            actBwExpand = Nothing
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub updateInfo()
        Try
            ' The header is rebuilt from the relation and the current actAnzahl, so it tracks
            ' every count change.
            Me.header = ModulControlAllgemein.checkLabelText(ModulFormularSonstiges.getListeInfo(actEigenschaft, actAnzahl))
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Example: actAnzahl 4 and offset 1 give 5 and a refreshed header; at -1 nothing changes.
    ''' </summary>
    Public Sub updateAnzahl(ByVal offset As Integer)
        Try
            If actAnzahl = -1 Then Exit Sub

            actAnzahl += offset
            updateInfo()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
#End Region

#Region "Find"
    ''' <summary>
    ''' Searches record nodes by instance id, both direct children and those inside groups. Returns
    ''' Nothing if the node is collapsed or the record is not found.
    ''' </summary>
    Public Function findRelDatensatzTV(ByVal record As ClassObjektRecord) As ClassDatensatzTV
        Dim eintrag As ClassEintragTV
        Dim datensatzTV As ClassDatensatzTV = Nothing
        Dim gruppenTV As ClassGruppeTV

        Try
            If Not Me.IsExpanded Then
                Exit Function
            End If

            For Each eintrag In Me.items
                Select Case eintrag.actTyp
                    Case ClassEintragTV.typFormularDaten.datensatz
                        Dim eintragDatensatzTV As ClassDatensatzTV = CType(eintrag, ClassDatensatzTV)
                        If eintragDatensatzTV.actRecord.actIDInstanz = record.actIDInstanz Then
                            Return eintragDatensatzTV
                        End If
                    Case ClassEintragTV.typFormularDaten.gruppe
                        gruppenTV = CType(eintrag, ClassGruppeTV)
                        ' For group nodes, returns the value left in datensatzTV when
                        ' findDatensatzTV reports a match.
                        If gruppenTV.findDatensatzTV(record, datensatzTV) Then
                            Return datensatzTV
                        End If
                End Select
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return datensatzTV
    End Function
#End Region

#Region "Gruppen"
    'Die übergebenen Records auch __integrieren__
    Public Sub insertGruppen(ByVal gruppenRecords As ClassDbRecordList)
        ' Keyed by display text and holding the raw group value, so groups come out sorted by
        ' display text and duplicate display texts collapse into one group.
        Dim gruppenListe As New SortedList 'key=anzuzeigender Gruppen....

        Try
            ' Old children are freed first, so even a Nothing list leaves the node empty instead
            ' of stale.
            freeSons()

            If gruppenRecords Is Nothing Then
                Exit Sub
            End If

            Dim objektDefinition As ClassObjektDefinition = actEigenschaft.getUnterObjektDefinition
            If objektDefinition Is Nothing Then
                Exit Sub
            End If

            Dim anzahlRecords As Integer
            Dim i As Integer
            Dim gruppenRecord As ClassDbRecord
            Dim anzeigeGruppenWert As String
            Dim gruppenWert As Object
            Dim gruppenTV As ClassGruppeTV

            '----- Liste der Gruppen und enstprechenden anzeigeGruppenwert aufbauen
            'Gruppenwerte aus der Datenbank
            anzahlRecords = gruppenRecords.Count
            ' Records are read by 1-based index here, from 1 to Count.
            For i = 1 To anzahlRecords Step 1
                gruppenRecord = gruppenRecords.getRecord(i)

                gruppenWert = gruppenRecord.getValue(actGruppenEigenschaft.actGebundenAn, True)
                ' A column named "#" plus the group field holds display text; if it exists it is
                ' used, otherwise the raw value converted with nzStr.
                If gruppenRecord.existFeld("#" & actGruppenEigenschaft.actGebundenAn) Then
                    anzeigeGruppenWert = ModulDatentypenSystem.nzStr(gruppenRecord.getValue("#" & actGruppenEigenschaft.actGebundenAn, True))
                Else
                    anzeigeGruppenWert = ModulDatentypenSystem.nzStr(gruppenWert)
                End If

                ' If two raw values show the same text, such as two ids both displayed as
                ' "Miller", only the first becomes a group.
                If Not gruppenListe.ContainsKey(anzeigeGruppenWert) Then
                    gruppenListe.Add(anzeigeGruppenWert, gruppenWert)
                End If
            Next

            '---- reale Listen aufbauen....inklusive einfügen der Records
            anzahlRecords = gruppenListe.Count - 1
            ' The SortedList is 0-based, so index Count-1 is the last group, in ascending display
            ' order.
            For i = 0 To anzahlRecords Step 1
                gruppenWert = gruppenListe.GetByIndex(i)

                gruppenTV = New ClassGruppeTV(Me, gruppenWert)
                If Not Me.actSelRecord Is Nothing Then
                    ' The group whose value matches the pending selection record, compared as
                    ' nzStr strings, receives it.
                    If ModulDatentypenSystem.nzStr(actSelRecord.getValue(actGruppenEigenschaft)) = ModulDatentypenSystem.nzStr(gruppenWert) Then
                        gruppenTV.actSelRecord = Me.actSelRecord
                    End If
                End If

                ' Groups open unless the definition asks to close them; the group holding the
                ' selection record opens in either case.
                gruppenTV.IsExpanded = Not objektDefinition.actGruppenSchließen OrElse gruppenTV.actSelRecord IsNot Nothing

                Me.add(gruppenTV)
            Next

            Me.actIsUnvollständig = False
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
#End Region

#Region "Listen"
    ''' <summary>
    ''' Replaces the children with one record node per loaded record. The node of the pending
    ''' selection record gets that record object and is selected after the count and header are
    ''' updated.
    ''' </summary>
    Public Sub insertListenEinträge(ByVal objektInstanz As ClassObjektRecordset)
        Dim record As ClassObjektRecord
        Dim datensatzTV As ClassDatensatzTV
        Dim selectedDatensatzTV As ClassDatensatzTV = Nothing

        Try
            freeSons()

            Dim objektDefinition As ClassObjektDefinition = actEigenschaft.getUnterObjektDefinition
            If objektDefinition Is Nothing Then Exit Sub

            For Each record In objektInstanz
                ' Object info is included only when the sub-object definition is a group type.
                datensatzTV = insertListenEintrag(record, objektDefinition.actIsGroup)

                If Not Me.actSelRecord Is Nothing Then
                    If record.actIDInstanz = actSelRecord.actIDInstanz Then
                        datensatzTV.actRecord = actSelRecord
                        selectedDatensatzTV = datensatzTV
                    End If
                End If
            Next record

            Me.actAnzahl = objektInstanz.Count
            Me.actIsUnvollständig = False
            updateInfo()

            If selectedDatensatzTV IsNot Nothing Then
                selectedDatensatzTV.selectItem(False)
            End If

            ' Cleared so a later fill does not select this record again.
            actSelRecord = Nothing
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one record node at the end of this node; returns Nothing if there is no sub-object
    ''' definition.
    ''' </summary>
    Public Function insertListenEintrag(ByVal record As ClassObjektRecord, ByVal inclObjInfo As Boolean) As ClassDatensatzTV
        Dim datensatzTV As ClassDatensatzTV = Nothing

        Try
            If actEigenschaft.getUnterObjektDefinition Is Nothing Then
                Exit Function
            End If

            datensatzTV = New ClassDatensatzTV(actRecordNavigation, record, inclObjInfo, actEigenschaft.actRelationNachFeld, False)

            ' With the header panel hidden, the child is pulled left by the open/close image width
            ' plus 2; a 16-wide image gives a left margin of -18.
            If Me.actKopfPanelGesamt.Visibility = Windows.Visibility.Collapsed Then
                datensatzTV.Margin = New Thickness(-(Me.actOpenCloseImage.Width + 2), 0, 0, 0)
            End If

            datensatzTV.actVaterTV = Me
            Me.add(datensatzTV)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return datensatzTV
    End Function

#End Region

#Region "DRAG + DROP"
    Private Sub actStackPanel_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnterEx, Me.DragOverEx
        Try
            ' Enter and over use the same check, with Nothing as the target record.
            ModulDragDrop.handleDragEnterOver(Nothing, e)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts dropped data under the parent record, not under this relation node; an effect of
    ''' None cancels the drop.
    ''' </summary>
    Private Sub actStackPanel_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DropEx
        Try
            If e.Effects = DragDropEffects.None Then
                Exit Sub
            End If

            Dim datensatzTV As ClassDatensatzTV = getVaterDatensatzTV()
            If datensatzTV Is Nothing Then
                Exit Sub
            End If

            ModulDragDrop.dragDropEinfügen(Me.actRecordNavigation.actApplikationUI, datensatzTV.actRecord, e.Data, ModulDragDrop.getZielEffects(e))
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
#End Region

#Region "Gruppe"
    ''' <summary>
    ''' Returns the matching group, or creates one at the top. A collapsed node is expanded manually
    ''' and flagged incomplete, and a new group is created without searching, since collapsing freed
    ''' the children.
    ''' </summary>
    Public Function getGruppe(ByVal gruppenWert As Object) As ClassGruppeTV
        Dim gruppe As ClassGruppeTV = Nothing

        Try
            If actGruppenEigenschaft Is Nothing Then
                Exit Function
            End If

            If Not Me.IsExpanded Then
                manuellExpand()
                actIsUnvollständig = True
            Else
                gruppe = Me.findGruppeTV(gruppenWert)
                If gruppe IsNot Nothing Then
                    Return gruppe
                End If
            End If

            gruppe = New ClassGruppeTV(Me, gruppenWert)
            insert(0, gruppe)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return gruppe
    End Function

    ''' <summary>
    ''' Compares through nzStr, so the values 5 and "5" match the same group. Casts every child to a
    ''' group node, so it is only meant for grouped relations.
    ''' </summary>
    Public Function findGruppeTV(ByVal gruppenWert As Object) As ClassGruppeTV
        Dim gruppe As ClassGruppeTV
        Dim gruppeTV As ClassGruppeTV = Nothing

        Try
            If Not Me.IsExpanded Then
                Exit Function
            End If

            For Each gruppe In Me.items
                If nzStr(gruppe.actGruppenWert) = nzStr(gruppenWert) Then
                    gruppeTV = gruppe
                    Exit For
                End If
            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return gruppeTV
    End Function

    ''' <summary>
    ''' Returns the existing record node, or creates one and inserts it at the top if first is True
    ''' and at the end otherwise. A collapsed node is expanded manually and flagged incomplete
    ''' first.
    ''' </summary>
    Public Function getDatensatz(ByVal record As ClassObjektRecord, Optional ByVal first As Boolean = True) As ClassDatensatzTV
        Dim datensatz As ClassDatensatzTV = Nothing

        Try
            If record Is Nothing Then
                Exit Function
            End If

            If Not Me.IsExpanded Then
                manuellExpand()
                actIsUnvollständig = True
            Else
                datensatz = Me.findRelDatensatzTV(record)
                If datensatz IsNot Nothing Then
                    Return datensatz
                End If
            End If

            datensatz = New ClassDatensatzTV(actRecordNavigation, record, _
                                      actEigenschaft.getUnterObjektDefinition.actIsGroup, actEigenschaft.actRelationNachFeld, False)
            Me.insertDatensatz(datensatz, first)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return datensatz
    End Function

    ''' <summary>
    ''' With grouping, the record goes into the group for its group value, created and expanded as
    ''' needed; without a group property it goes under this node directly. The group node only
    ''' exists when actGruppenEigenschaft is set.
    ''' </summary>
    Public Sub insertDatensatz(ByVal datensatz As ClassDatensatzTV, Optional ByVal first As Boolean = True)
        Try
            Dim gruppe As ClassGruppeTV
            Dim gruppenWert As Object
            If actGruppenEigenschaft Is Nothing Then
                gruppe = Nothing
            Else
                gruppenWert = datensatz.actRecord.getValue(actGruppenEigenschaft)
                gruppe = getGruppe(gruppenWert)
                If gruppe Is Nothing Then Exit Sub

                gruppe.manuellExpand()
            End If

            If gruppe Is Nothing Then
                datensatz.actVaterTV = Me
                If first Then
                    Me.insert(0, datensatz)
                Else
                    Me.add(datensatz)
                End If
            Else
                datensatz.actVaterTV = gruppe
                If first Then
                    gruppe.insert(0, datensatz)
                Else
                    gruppe.add(datensatz)
                End If
            End If
            ' Each inserted record adds one to the header count, whether it was placed in a group
            ' or directly.
            updateAnzahl(1)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
#End Region
End Class
