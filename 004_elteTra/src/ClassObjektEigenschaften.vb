' Builds and caches, per object definition, the collections of property objects that describe its
' fields and relations. getDefaultEigenschaften assembles the full set once. It starts from the
' parent derivation's full set, or from the system properties when there is no parent. It then
' merges in the properties loaded for this definition, adds a documents relation and sorts
' everything by name key. The other getters derive filtered views from that set (form, list, short
' info, sync, relations) and cache each one under SyncLock on the instance, while reset drops
' every cache so the next call rebuilds it.
Option Compare Text

Public Class ClassObjektEigenschaften

    Public actMasken As ClassMasken
    Public actDefHauptgruppe As ClassObjektDefinition

    ''' <summary>
    ''' Full sorted property set, keyed by bound field. Nothing means it is not built yet or a build
    ''' failed, and every derived view below is filled from it.
    ''' </summary>
    Public actEigenschaften As Collection = Nothing
    ''' <summary>
    ''' Each derived view is cached on its own. Once built, it is not refreshed when
    ''' actEigenschaften changes, only after reset.
    ''' </summary>
    Public actEigenschaftenFormular As Collection = Nothing
    Public actEigenschaftenListe As Collection = Nothing
    Public actEigenschaftenKurzinfo As Collection = Nothing
    Public actEigenschaftenAbgleich As Collection = Nothing
    Public actEigenschaftenRelationen As Collection = Nothing

    ''' <summary>
    ''' masken supplies the loader for this definition's own properties. defHauptgruppe supplies the
    ''' parent derivation, the form and list order, and the ID used as prefix in relation keys.
    ''' </summary>
    Public Sub New(ByVal masken As ClassMasken, ByVal defHauptgruppe As ClassObjektDefinition)

        actMasken = masken
        actDefHauptgruppe = defHauptgruppe

    End Sub

    ''' <summary>
    ''' Clearing every cache, not just the full set, keeps the derived views from outliving the set
    ''' they were filtered from.
    ''' </summary>
    Public Sub reset()
        Try

            actEigenschaften = Nothing
            actEigenschaftenFormular = Nothing
            actEigenschaftenListe = Nothing
            actEigenschaftenKurzinfo = Nothing
            actEigenschaftenAbgleich = Nothing
            actEigenschaftenRelationen = Nothing

        Catch ex As Exception

            showError(ex)

        End Try
    End Sub

    Public Function getDefaultEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection

        Try

            SyncLock (Me)


                If actEigenschaften Is Nothing Then

                    actEigenschaften = New Collection
                    ' Set only after every step succeeds. The Finally block discards a half-built
                    ' set, also on the Exit Function paths, so a later call retries instead of
                    ' returning partial data.
                    Dim fertig As Boolean = False

                    Try
                        ' A derived definition starts from its parent's complete set, which builds
                        ' the parent's set first if needed. A root definition starts from the
                        ' system properties.
                        If actDefHauptgruppe.actAbleitungVater IsNot Nothing Then
                            eigenschaften = actDefHauptgruppe.actAbleitungVater.actEigenschaften.getDefaultEigenschaften
                        Else
                            eigenschaften = actDefHauptgruppe.actMasken.getSystemEigenschaften
                        End If
                        If eigenschaften Is Nothing Then Exit Function

                        ' At this point actEigenschaften is still empty, so importEigenschaften
                        ' ignores override flags and adds every inherited entry.
                        importEigenschaften(eigenschaften)

                        ' The definition's own properties. Entries flagged as overrides replace
                        ' the inherited entry with the same bound field.
                        eigenschaften = actMasken.actDatenordnerZugriff.loadEigenschaften(Me)
                        If eigenschaften Is Nothing Then Exit Function

                        importEigenschaften(eigenschaften)

                        ' Inserted before sorting, so the documents relations end up in name-key
                        ' order with the rest.
                        insertDokumenteRelation()

                        actEigenschaften = sortEigenschaften(actEigenschaften)
                        fertig = True
                    Finally
                        If Not fertig Then actEigenschaften = Nothing
                    End Try

                End If

            End SyncLock

            ' Nothing when the build failed or a source returned Nothing.
            result = actEigenschaften

        Catch ex As Exception

            showError(ex)

        End Try

        getDefaultEigenschaften = result

    End Function

    ''' <summary>
    ''' Adds relation properties to the documents object for ordinary main groups only. The archive
    ''' option decides whether one relation or a current/archive pair is added.
    ''' </summary>
    Private Sub insertDokumenteRelation()
        Try

            If actDefHauptgruppe.isDokument Then Exit Sub
            If actDefHauptgruppe.actIsSystemObjekt Then Exit Sub
            If actDefHauptgruppe.actKeineEchteHauptgruppe Then Exit Sub

            ' An existing relation to the documents object, e.g. one inherited from a parent,
            ' suppresses the insertion so it is not added twice.
            For Each eigenschaft As ClassObjektEigenschaft In actEigenschaften
                If eigenschaft.actTyp = eigenschaftTyp.Relation AndAlso eigenschaft.actIDUnterobjekt = IDObjektDokumente Then Exit Sub
            Next

            'Dokumente-Relation einfügen
            Dim archivmonate As Integer = nzInt(actDefHauptgruppe.actMasken.actDatenordnerZugriff.actGlobalOptions.getOption("System", "documentsInArchiveMonths", _
                                                                  dbFeldTyp.typGanzeZahl, 6, False))

            ' Option System/documentsInArchiveMonths defaults to 6. With 0, one relation for
            ' object "X" is added with selection BezugIDObjekt='X'. Any other value splits the
            ' documents into two relations.
            If archivmonate = 0 Then

                Dim selektion As String = "BezugIDObjekt='" & actDefHauptgruppe.actIDObjekt & "'"
                If Not insertRelation(actEigenschaften, "RelationDokumente", IDObjektDokumente, 0, "Dokumente", "Dokumente", "BezugIDInstanz", selektion, 0) Then Exit Sub

            Else

                ' The {DokumenteArchivSelektion} placeholder is passed to
                ' relationsSelektionAnpassen together with the object filter.
                Dim selektion As String = relationsSelektionAnpassen(actDefHauptgruppe.actMasken.actDatenordnerZugriff, "{DokumenteArchivSelektion} AND BezugIDObjekt='" & actDefHauptgruppe.actIDObjekt & "'", "RelationDokumente")
                If Not insertRelation(actEigenschaften, "RelationDokumente", IDObjektDokumente, 0, "Dokumente", "Dokumente", "BezugIDInstanz", selektion, 0) Then Exit Sub

                ' The archive relation uses the same selection text with NOT in front.
                insertRelation(actEigenschaften, "RelationDokumenteArchiv", IDObjektDokumente, 0, "Dokumente (Archiv)", "Dokumente (Archiv)", "BezugIDInstanz", "NOT " & selektion, 0)
            End If


        Catch ex As Exception

            showError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Turns one relation target into relation properties. A non-group target yields one entry. A
    ''' group is walked recursively through its derivations, so every non-group descendant gets its
    ''' own entry.
    ''' </summary>
    Public Sub insertRelationAbleitungen(ByVal eigenschaften As Collection, _
                                          ByVal defRelation As ClassObjektDefinition, _
                                          ByRef relationAutoOpen As Boolean, _
                                          ByVal relationID As String, _
                                          ByVal relationFeld As String, _
                                          ByVal relationSelektion As String, _
                                          ByVal relationBezeichnung As String)

        Try
            If Not defRelation.actIsGroup Then

                Dim relationTyp As String
                Dim eigenschaftenID As String

                ' The key suffix prefers actOldTypWert when set, so it can differ from the
                ' target's current object ID.
                If defRelation.actOldTypWert <> "" Then
                    relationTyp = defRelation.actOldTypWert
                Else
                    relationTyp = defRelation.actIDObjekt
                End If

                ' Example: relationID "R1" and type "Kunde" give key "R1/Kunde". With
                ' relationBezeichnung "Partner", the label becomes "Partner: Kunde".
                eigenschaftenID = relationID & "/" & relationTyp


                Dim lBezeichnung As String = defRelation.actBezeichnung

                If relationBezeichnung <> "" Then lBezeichnung = relationBezeichnung & ": " & lBezeichnung

                If Not insertRelation(eigenschaften,
                                    eigenschaftenID,
                                    defRelation.actIDObjekt,
                                    relationAutoOpen,
                                    lBezeichnung,
                                    defRelation.actInterneBezeichnung,
                                    relationFeld,
                                    relationSelektion,
                                    False) Then Exit Sub

            Else
                ' Each derivation is passed with the same key prefix, field, selection and label
                ' prefix. Keys still differ by each derivation's own type suffix.
                Dim ableitungen As Collection = defRelation.getAbleitungen

                If Not ableitungen Is Nothing Then
                    For Each defRelation In ableitungen
                        insertRelationAbleitungen(eigenschaften,
                                                  defRelation,
                                                  relationAutoOpen,
                                                  relationID,
                                                  relationFeld,
                                                  relationSelektion,
                                                  relationBezeichnung)
                    Next
                End If

            End If

        Catch ex As Exception

            showError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Creates a relation property from a generated record and adds it to eigenschaften. Returns
    ''' False only when a step throws; the error is shown rather than rethrown.
    ''' </summary>
    Public Function insertRelation(ByVal eigenschaften As Collection,
                                   ByVal gebundenAn As String,
                                   ByVal IDObjekt As String,
                                   ByVal autoOpen As Boolean,
                                   ByVal bezeichnung As String,
                                   ByVal interneBezeichnung As String,
                                   ByVal nachFeld As String,
                                   ByVal selektion As String,
                                   ByVal showAbleitungsInfo As Boolean) As Boolean

        insertRelation = False

        Try
            Dim eigenschaft As ClassObjektEigenschaft

            Dim record As New ClassDbRecord(True)

            ' system_ID joins the owner's object ID and gebundenAn, e.g. "X/RelationDokumente".
            record.add("system_ID", actDefHauptgruppe.actIDObjekt & "/" & gebundenAn)
            record.add("bound_on", gebundenAn)
            record.add("name", bezeichnung)
            record.add("substitution_symbol", interneBezeichnung)
            record.add("type", CInt(eigenschaftTyp.Relation))
            record.add("IDsub_object", IDObjekt)
            record.add("relation_field", nachFeld)
            record.add("relation_auto_open", autoOpen)
            record.add("relation_selection", selektion)
            record.add("relation_derivation_info", showAbleitungsInfo)

            eigenschaft = New ClassObjektEigenschaft(actDefHauptgruppe.actMasken, actDefHauptgruppe, record)

            addEigenschaft(eigenschaften, eigenschaft)

            insertRelation = True

        Catch ex As Exception

            showError(ex)

        End Try

    End Function

    ''' <summary>
    ''' Ordered by actFormOrder, not by name key. Names without a matching property are skipped, and
    ''' so are relation properties.
    ''' </summary>
    Public Function getFormularEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection = getDefaultEigenschaften()
        ' A failed default build returns Nothing here without creating the form cache, so a later
        ' call can try again.
        If eigenschaften Is Nothing Then Exit Function

        Try

            SyncLock (Me)


                If actEigenschaftenFormular Is Nothing Then

                    actEigenschaftenFormular = New Collection


                    Dim eigenschaft As ClassObjektEigenschaft
                    For Each name As String In actDefHauptgruppe.actFormOrder
                        eigenschaft = doFindEigenschaft(eigenschaften, name)
                        If eigenschaft IsNot Nothing Then
                            If eigenschaft.actTyp <> eigenschaftTyp.Relation Then
                                addEigenschaft(actEigenschaftenFormular, eigenschaft)
                            End If
                        End If

                    Next

                End If

            End SyncLock

            result = actEigenschaftenFormular

        Catch ex As Exception

            showError(ex)

        End Try

        getFormularEigenschaften = result

    End Function

    ''' <summary>
    ''' Same scheme as the form view, but ordered by actListOrder.
    ''' </summary>
    Public Function getListeEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection = getDefaultEigenschaften()
        If eigenschaften Is Nothing Then Exit Function

        Try

            SyncLock (Me)


                If actEigenschaftenListe Is Nothing Then

                    actEigenschaftenListe = New Collection


                    Dim eigenschaft As ClassObjektEigenschaft
                    For Each name As String In actDefHauptgruppe.actListOrder
                        eigenschaft = doFindEigenschaft(eigenschaften, name)
                        If eigenschaft IsNot Nothing Then
                            If eigenschaft.actTyp <> eigenschaftTyp.Relation Then
                                addEigenschaft(actEigenschaftenListe, eigenschaft)
                            End If
                        End If

                    Next

                End If

            End SyncLock

            result = actEigenschaftenListe

        Catch ex As Exception

            showError(ex)

        End Try

        getListeEigenschaften = result

    End Function

    ''' <summary>
    ''' Built from the form view, so it keeps form order and never contains relations.
    ''' </summary>
    Public Function getKurzinfoEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection = getFormularEigenschaften()
        If eigenschaften Is Nothing Then Exit Function

        Try

            SyncLock (Me)

                If actEigenschaftenKurzinfo Is Nothing Then

                    actEigenschaftenKurzinfo = New Collection


                    For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                        If eigenschaft.actFlagKurzinfo Then
                            addEigenschaft(actEigenschaftenKurzinfo, eigenschaft)
                        End If
                    Next


                End If
            End SyncLock

            result = actEigenschaftenKurzinfo

        Catch ex As Exception

            showError(ex)

        End Try

        getKurzinfoEigenschaften = result

    End Function

    ''' <summary>
    ''' Only properties with actAbgleichFeld set. Entries are added in the order of the default set.
    ''' </summary>
    Public Function getSyncEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection = getDefaultEigenschaften()
        If eigenschaften Is Nothing Then Exit Function

        Try

            SyncLock (Me)
                If actEigenschaftenAbgleich Is Nothing Then

                    actEigenschaftenAbgleich = New Collection


                    For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                        If eigenschaft.actAbgleichFeld Then
                            addEigenschaft(actEigenschaftenAbgleich, eigenschaft)
                        End If
                    Next
                    sortEigenschaften(actEigenschaftenAbgleich)

                End If
            End SyncLock

            result = actEigenschaftenAbgleich

        Catch ex As Exception

            showError(ex)

        End Try

        getSyncEigenschaften = result

    End Function

    ''' <summary>
    ''' Relation properties only, in default-set order. These are exactly the entries the form and
    ''' list views leave out.
    ''' </summary>
    Public Function getRelationenEigenschaften() As Collection

        Dim result As Collection = Nothing
        Dim eigenschaften As Collection = getDefaultEigenschaften()
        If eigenschaften Is Nothing Then Exit Function

        Try

            SyncLock (Me)


                If actEigenschaftenRelationen Is Nothing Then

                    actEigenschaftenRelationen = New Collection

                    For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                        If eigenschaft.actTyp = eigenschaftTyp.Relation Then
                            addEigenschaft(actEigenschaftenRelationen, eigenschaft)
                        End If
                    Next

                End If

            End SyncLock

            result = actEigenschaftenRelationen

        Catch ex As Exception

            showError(ex)

        End Try

        getRelationenEigenschaften = result

    End Function

#Region "Start/Stop"

    ''' <summary>
    ''' Merges a batch into actEigenschaften. Overrides only apply when the set already held entries
    ''' before this batch. The check is taken once, so entries added by the same batch never count.
    ''' </summary>
    Public Sub importEigenschaften(ByVal eigenschaften As Collection)
        Try
            Dim eigenschaft As ClassObjektEigenschaft
            Dim eigenschaft2 As ClassObjektEigenschaft

            Dim hasEigenschaften As Boolean = (actEigenschaften.Count > 0)

            For Each eigenschaft In eigenschaften
                ' An override needs an existing entry with the same bound field. The old entry is
                ' removed and the new one takes its key.
                If hasEigenschaften AndAlso eigenschaft.actÜberschreibung Then
                    eigenschaft2 = doFindEigenschaft(actEigenschaften, eigenschaft.actGebundenAn)
                    If eigenschaft2 Is Nothing Then
                        ' A missing override target shows a message and stops the import of the
                        ' remaining entries. The caller is not told, and the build continues with
                        ' what was added.
                        aBMsgBox("Ungültige Überschreibung der Eigenschaft '{Info1}'", eigenschaft.actGebundenAn, "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Sub
                    End If
                    removeEigenschaft(actEigenschaften, eigenschaft2.actGebundenAn)

                    ' Standard-system-field status comes from the replaced entry, so overriding a
                    ' field never changes that status.
                    eigenschaft.actIsStandardSystemFeld = eigenschaft2.actIsStandardSystemFeld

                End If

                addEigenschaft(actEigenschaften, eigenschaft)

            Next

        Catch ex As Exception

            showError(ex)

        End Try
    End Sub

#End Region


End Class
