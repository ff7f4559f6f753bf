' Gives access to one data folder and its database. Subclasses load object definitions, options,
' rights and short infos through the MustOverride members. The base class builds folder paths and
' turns property values into display text. The constructor passes this instance to a ClassMasken
' and a ClassDbOptions, so definition lookups and global options call back into the subclass.
' Short infos of object instances are kept in actKurzinfos, a keyed Collection that works as a
' bounded most-recently-used cache and also as the lock for text conversion. getKurzinfo(record)
' joins property texts from getTextEx, which resolves reference properties through that cache.
Option Compare Text
Public MustInherit Class ClassDatenordnerZugriff
    Public actDatenOrdner As String
    Public actSqlAnmeldung As ClassAnmeldung
    Public actApplDef As ClassApplDef
    Public actMasken As ClassMasken
    Public actGlobalOptions As ClassDbOptions
    Public actIDData As String = ""
    Public actMasterBestand As Boolean
    Public actObjectVersion As DateTime
    Public actDbVersion As DateTime
    Public actSqlAssemblyVersion As DateTime
    Public actIDDataMasterbestand As String

    ''' <summary>
    ''' Both helper objects receive Me. ClassDbOptions only stores the reference, so the subclass's
    ''' doGetOption runs no earlier than the first getOption call. An exception is passed to
    ''' showError and leaves the later fields unassigned.
    ''' </summary>
    Public Sub New(datenOrdner As String, applDef As ClassApplDef, sqlAnmeldung As ClassAnmeldung, IDData As String, MasterBestand As Boolean, objectVersion As DateTime, dbVersion As DateTime, sqlAssemblyVersion As DateTime, IDDataMasterbestand As String)
        Try
            actDatenOrdner = datenOrdner
            actSqlAnmeldung = sqlAnmeldung
            actIDData = IDData
            actApplDef = applDef
            actMasken = New ClassMasken(Me)
            actGlobalOptions = New ClassDbOptions(Me, "")
            actMasterBestand = MasterBestand
            actObjectVersion = objectVersion
            actDbVersion = dbVersion
            actSqlAssemblyVersion = sqlAssemblyVersion
            actIDDataMasterbestand = IDDataMasterbestand
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to actMasken with an empty third argument and passes mitMeldung through unchanged.
    ''' </summary>
    Public Function getObjektDefinition(IDObjekt As String,
                                        Optional mitMeldung As Boolean = True) As ClassObjektDefinition
        getObjektDefinition = actMasken.getObjektDefinition(IDObjekt, mitMeldung, "")
    End Function

    Public MustOverride Function getKurzinfo(def As ClassObjektDefinition, IDInstanz As String) As String
    Public MustOverride Function doGetOption(key As String, typ As ModulDatentypen.dbFeldTyp, standard As Object) As Object
    Public MustOverride Function doSetOption(key As String, typ As ModulDatentypen.dbFeldTyp, daten As Object) As Boolean
    Public MustOverride Function doDelOption(key As String) As Boolean

    Public MustOverride Function getObjektDefEx(masken As ClassMasken, IDObjekt As String) As ClassObjektDefinition

    Public MustOverride Function loadSons(def As ClassObjektDefinition) As Boolean


    Public MustOverride Function loadEigenschaften(eigenschaften As ClassObjektEigenschaften) As Collection

    Public MustOverride Function loadSystemEigenschaften(masken As ClassMasken) As Collection
    Public MustOverride Function getAuswahllisteEx(masken As ClassMasken, IDListe As String) As ClassAuswahlliste
    Public MustOverride Function getAuswahllisteWerte(liste As ClassAuswahlliste, selektion As String) As ClassDbRecordList

    Public MustOverride Function getDefRechtDirekt(IDBenutzerGruppe As String,
                                                   def As ClassObjektDefinition,
                                                   ByRef rechtOhneGruppenErbung As ClassRechtInclSel,
                                                   ByRef rechtInclGruppenErbung As ClassRechtInclSel) As Boolean

    Public MustOverride Function getEigenschaftenRechte(IDBenutzerGruppe As String, def As ClassObjektDefinition,
                                                        ByRef eigenschaftenRechteOhneGruppenErbung As Collection,
                                                        ByRef eigenschaftenRechteInclGruppenErbung As Collection) _
                                                        As Boolean


    ''' <summary>
    ''' Uses this instance's own application definition and data ID. On error it returns Nothing
    ''' after showError.
    ''' </summary>
    Public Function getTempOrdnerEx() As String
        Try
            getTempOrdnerEx = getTempApplOrdnerEx(actApplDef, actIDData)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds &lt;temp&gt;\&lt;actBezeichnung&gt;_&lt;IDData&gt; and creates the folder on first
    ''' use. For example, Bezeichnung "App" and IDData "7" give getTempOrdner() &amp; "\App_7".
    ''' </summary>
    Public Function getTempApplOrdnerEx(applDef As ClassApplDef, IDData As String) As String
        Try
            getTempApplOrdnerEx = getTempOrdner() & "\" & applDef.actBezeichnung & "_" & IDData
            If existOrdner(getTempApplOrdnerEx) = False Then
                createOrdner(getTempApplOrdnerEx, True)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' A WebAppData option on the command line overrides the default. Without it the result is the
    ''' data folder plus \WebAppData, so "D:\Daten" gives "D:\Daten\WebAppData". The folder is not
    ''' created here.
    ''' </summary>
    Public Function getWebDataOrdner() As String
        Try
            Dim DataOrdner As String = getOption(getCmdLine(), "WebAppData")
            If DataOrdner = "" Then
                DataOrdner = actDatenOrdner & "\WebAppData"
            End If
            getWebDataOrdner = DataOrdner
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads section Archiv, field ArchivOrdner from the global options. Because actGlobalOptions
    ''' has an empty main folder, the key is "Archiv\ArchivOrdner". An empty value falls back to
    ''' &lt;data folder&gt;\Archiv.
    ''' </summary>
    Public Function getArchivOrdnerx() As String
        Try
            getArchivOrdnerx = nzStr(actGlobalOptions.getOption("Archiv", "ArchivOrdner", ModulDatentypen.dbFeldTyp.typText, ""))
            If getArchivOrdnerx = "" Then
                getArchivOrdnerx = actDatenOrdner & "\Archiv"
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Joins the archive folder with the relative path stored in the record's Dateninfo field. An
    ''' empty relative path returns Nothing rather than the bare archive folder.
    ''' </summary>
    Public Function getDokuPfad(dokuZeile As ClassDbRecord) As String
        Try
            Dim Pfad As String
            Pfad = getRelPfadX(dokuZeile)
            If Pfad = "" Then Exit Function
            getDokuPfad = getArchivOrdnerx() & "\" & Pfad
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getRelPfadX(dokuZeile As ClassDbRecord) As String
        Try
            getRelPfadX = nzStr(dokuZeile.getValue("Dateninfo", True))
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

#Region "Kurzinfo"
    ''' <summary>
    ''' Drops the cached short info of one instance, so the next lookup rebuilds it through
    ''' getKurzinfo. An empty ID is ignored. Runs under the same lock as getKurzinfoDef.
    ''' </summary>
    Public Sub resetKurzinfo(def As ClassObjektDefinition, IDInstanz As String)
        Try
            If IDInstanz = "" Then Exit Sub
            SyncLock (actKurzinfos)
                Dim key As String = getKurzinfoKey(def, IDInstanz)

                If actKurzinfos.Contains(key) Then actKurzinfos.Remove(key)
            End SyncLock
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Holding the lock for the whole lookup keeps the placeholder, the rebuild and the reordering
    ''' in getKurzinfoCache from interleaving with other threads.
    ''' </summary>
    Public Function getKurzinfoDef(def As ClassObjektDefinition, IDInstanz As String) As String
        Try
            If IDInstanz = "" Then Exit Function

            SyncLock (actKurzinfos)
                getKurzinfoDef = getKurzinfoCache(def, IDInstanz)
            End SyncLock
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Upper bound on cached short infos; beyond it the oldest entries are dropped.
    ''' </summary>
    Private Const maxCacheKurzinfo = 512
    ''' <summary>
    ''' Callers hold the actKurzinfos lock. An empty cached text counts as a miss, so an instance
    ''' whose short info is empty is rebuilt on every request.
    ''' </summary>
    Private Function getKurzinfoCache(def As ClassObjektDefinition, IDInstanz As String) As String
        Try
            If IDInstanz = "" Then Exit Function
            Dim key As String = getKurzinfoKey(def, IDInstanz)

            getKurzinfoCache = findKurzinfo(key)
            If getKurzinfoCache = "" Then
                '' um Zirkelbezug zu verhindern
                If actKurzinfos.Contains(key) Then actKurzinfos.Remove(key)
                ' While getKurzinfo runs, the key holds the placeholder "Zirkelbezug". A nested
                ' lookup of the same instance finds this non-empty text and returns it instead of
                ' recursing again.
                actKurzinfos.Add("Zirkelbezug", key)
                getKurzinfoCache = getKurzinfo(def, IDInstanz)
            End If

            ''Aufruf nach oben holen
            If actKurzinfos.Contains(key) Then actKurzinfos.Remove(key)
            ' Removing and re-adding moves the entry to the end of the Collection and replaces the
            ' placeholder with the real text. This keeps entries ordered from least to most
            ' recently used.
            actKurzinfos.Add(getKurzinfoCache, key)

            ' Collection indices start at 1, so Remove(1) evicts the oldest entry. With 513
            ' entries, one removal brings the count back to 512.
            While actKurzinfos.Count > maxCacheKurzinfo
                actKurzinfos.Remove(1)
            End While
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keys are &lt;table name&gt;/&lt;instance ID&gt; and values are short info texts. The
    ''' Collection is also the lock object for the cache and for eigenschaftToString. Collection
    ''' keys compare case-insensitively.
    ''' </summary>
    Public actKurzinfos As New Collection

    ''' <summary>
    ''' Table name "Kunde" and ID "42" give the key "Kunde/42", so equal IDs in different tables do
    ''' not collide.
    ''' </summary>
    Private Function getKurzinfoKey(def As ClassObjektDefinition, IDInstanz As String) As String
        Try
            getKurzinfoKey = def.actTableName & "/" & IDInstanz
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent and does not move the entry. Callers that need
    ''' consistency with the cache hold the actKurzinfos lock.
    ''' </summary>
    Public Function findKurzinfo(key As String) As String
        Try
            If actKurzinfos.Contains(key) Then findKurzinfo = actKurzinfos(key)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Takes the cache lock because object-type properties resolve through getKurzinfoCache.
    ''' SyncLock is reentrant on the same thread, so a nested conversion from within getKurzinfo
    ''' does not deadlock.
    ''' </summary>
    Public Function eigenschaftToString(eigenschaft As ClassObjektEigenschaft, daten As Object, Optional hideLeereDaten As Boolean = True _
                                         , Optional jahreAnzeigen As Boolean = False, Optional ByVal record As ClassDbRecord = Nothing) As String
        Try
            SyncLock (actKurzinfos)
                eigenschaftToString = doEigenschaftToString(eigenschaft, daten, hideLeereDaten, jahreAnzeigen, record)
            End SyncLock
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the text by property type. Objekt gives the referenced instance's short info;
    ''' Eigenschaft gives the caption of the named property in the sub-definition; Kodierung maps
    ''' the code through its selection list; every other type is formatted by data type. An empty ID
    ''' or key returns Nothing, and a missing sub-definition returns the raw value.
    ''' </summary>
    Public Function doEigenschaftToString(eigenschaft As ClassObjektEigenschaft, daten As Object, hideLeereDaten As Boolean _
                                         , Optional jahreAnzeigen As Boolean = False, Optional ByVal record As ClassDbRecord = Nothing) As String
        Try
            Dim IDObjekt As String
            Dim def As ClassObjektDefinition
            Dim code As ClassAuswahlliste
            If eigenschaft.actTyp = eigenschaftTyp.Objekt Then
                IDObjekt = nzStr(daten)
                If IDObjekt = "" Then Exit Function
                def = eigenschaft.getUnterObjektDefinition(record)
                If def Is Nothing Then
                    doEigenschaftToString = IDObjekt
                    Exit Function
                Else
                    doEigenschaftToString = getKurzinfoCache(def, IDObjekt)
                End If
            ElseIf eigenschaft.actTyp = eigenschaftTyp.Eigenschaft Then
                Dim key As String = nzStr(daten)
                If key = "" Then Exit Function
                def = eigenschaft.getUnterObjektDefinition(record)
                If def Is Nothing Then
                    doEigenschaftToString = key
                    Exit Function
                End If
                Dim unterEigenschaft As ClassObjektEigenschaft = def.findEigenschaft(key, False)
                If unterEigenschaft Is Nothing Then
                    doEigenschaftToString = key
                Else
                    doEigenschaftToString = unterEigenschaft.actBezeichnung
                End If
            ElseIf eigenschaft.actTyp = eigenschaftTyp.Kodierung Then
                code = eigenschaft.getAuswahlliste()
                If Not code Is Nothing Then
                    doEigenschaftToString = code.codeToString(daten)
                Else
                    doEigenschaftToString = nzStr(daten)
                End If
            Else
                If eigenschaft.actDatentypUser = dbFeldTyp.typMemo And eigenschaft.actIsRtfMemo Then
                    doEigenschaftToString = asciiOrRtfToString(nzStr(daten))
                Else
                    ' When the property is set to show zero, empty-value hiding is switched off:
                    ' hideLeereDaten True with actShowZero True passes False.
                    doEigenschaftToString = dataToString(daten, eigenschaft.actDatentypUser, hideLeereDaten And Not eigenschaft.actShowZero, jahreAnzeigen)
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getTextEx(record As ClassDbRecord, eigenschaft As ClassObjektEigenschaft, Optional jahreAnzeigen As Boolean = False) As String
        Try
            ' The raw value is read once. The record's display cache uses the same field name
            ' prefixed with "#".
            Dim WertOrig As Object = record.getValue(eigenschaft.actGebundenAn, True)

            Select Case eigenschaft.actTyp
                Case eigenschaftTyp.Objekt, eigenschaftTyp.Kodierung, eigenschaftTyp.Eigenschaft

                    ' For reference and code types the built text is stored in the record under
                    ' "#" plus the bound field. Later calls for the same record then return it
                    ' without a cache lookup or list decoding.
                    Dim Feld As ClassDbFeld = record.findFeldx("#" & eigenschaft.actGebundenAn)
                    If Not Feld Is Nothing Then
                        getTextEx = nzStr(Feld.actWert)
                    Else
                        getTextEx = eigenschaftToString(eigenschaft, WertOrig, True, False, record)
                        Call record.setValueEx("#" & eigenschaft.actGebundenAn, getTextEx)
                    End If
                Case Else
                    ' Other types are formatted on every call, with empty values hidden unless the
                    ' property shows zero.
                    getTextEx = eigenschaftToString(eigenschaft, WertOrig, Not eigenschaft.actShowZero, jahreAnzeigen)
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a short info from the record itself instead of reloading the instance. The object ID
    ''' in system_idObject selects the definition, and each of its short info properties contributes
    ''' its display text.
    ''' </summary>
    Public Function getKurzinfo(record As ClassDbRecord) As String
        Try
            Dim IDObjekt As String = nzStr(record.getValue("system_idObject", True))
            Dim def As ClassObjektDefinition = getObjektDefinition(IDObjekt)
            If def Is Nothing Then
                getKurzinfo = "Unbekannte Objekt"
                Exit Function
            End If

            Dim Eigenschaften As Collection = def.getKurzinfoEigenschaften()
            Dim eigenschaft As ClassObjektEigenschaft
            Dim text As String
            ' Non-empty texts are shortened by cutString and joined with ", ", so texts "A", ""
            ' and "B" give "A, B".
            For Each eigenschaft In Eigenschaften
                text = getTextEx(record, eigenschaft)
                If text <> "" Then
                    If getKurzinfo <> "" Then getKurzinfo = getKurzinfo & ", "
                    getKurzinfo = getKurzinfo & cutString(text)
                End If
            Next

            ' Falls back to the record ID when no property yielded text, and prefixes records that
            ' carry any system_delete_at value as deleted.
            If getKurzinfo = "" Then getKurzinfo = nzStr(record.getValue("system_ID", True))
            If Not record.getValue("system_delete_at", True) Is Nothing Then
                getKurzinfo = "Gelöscht: " & getKurzinfo
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Class
