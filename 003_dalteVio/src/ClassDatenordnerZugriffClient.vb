' Gives a client access to its data folder by passing each option, pick-list, object-definition,
' property and rights request to the held client session, then building the shared model objects
' from the records that come back. Each method runs inside a Try block that reports exceptions
' through ModulMeldung.showError. After an exception the method returns the value it held at that
' point, which starts as False, Nothing, the caller's standard value or an empty string. Callers
' must therefore test for those values, because no exception reaches them. The session passed to
' the constructor is the only state this class adds to its base class.
Option Compare Text
Imports elteTra

Public Class ClassDatenordnerZugriffClient
    Inherits ClassDatenordnerZugriff

    ''' <summary>
    ''' The session that every server call goes through; it is set only by the constructor and is
    ''' never replaced.
    ''' </summary>
    Dim actClientSitzung As ClassClientSitzung

    Public Sub New( _
                clientSitzung As ClassClientSitzung, _
                datenOrdner As String, _
                applDef As ClassApplDef, _
                sqlAnmeldung As ClassAnmeldung, _
                IDData As String, _
                MasterBestand As Boolean, _
                objectVersion As Date, _
                dbVersion As Date, _
                sqlAssemblyVersion As Date, _
                IDDataMasterbestand As String _
             )

        ' The base class receives the folder, definitions, login and version dates; this class
        ' keeps only the session on top of them.
        MyBase.New(datenOrdner, applDef, sqlAnmeldung, IDData, MasterBestand, objectVersion, dbVersion, sqlAssemblyVersion, IDDataMasterbestand)
        actClientSitzung = clientSitzung
    End Sub

    Public Overrides Function doDelOption(key As String) As Boolean
        Dim erg As Boolean = False
        Try
            erg = actClientSitzung.delDbOption(key)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Overrides Function doGetOption(key As String, typ As ModulDatentypen.dbFeldTyp, standard As Object) As Object
        ' Starting from standard means a failed session call still hands back the caller's default
        ' instead of Nothing.
        Dim erg As Object = standard
        Try
            erg = actClientSitzung.getDbOption(key, typ, standard)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Overrides Function doSetOption(key As String, typ As ModulDatentypen.dbFeldTyp, daten As Object) As Boolean
        Dim erg As Boolean = False
        Try
            erg = actClientSitzung.setDbOption(key, typ, daten)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Builds a pick-list from its definition record by reading the name, data type, auto-insert
    ''' flag and coded flag. If no record exists for IDListe, it returns Nothing.
    ''' </summary>
    Public Overloads Overrides Function getAuswahllisteEx(masken As ClassMasken, IDListe As String) As ClassAuswahlliste
        Dim erg As ClassAuswahlliste = Nothing
        Try
            Dim rec As ClassDbRecord
            Dim ListenName As String
            Dim ListenTyp As ModulDatentypen.dbFeldTyp
            Dim AutoInsert As Boolean
            Dim Kodiert As Boolean
            rec = getAuswahllisteRecord(IDListe)
            If rec Is Nothing Then Exit Try
            ListenName = nzStr(rec.getValue("actName"))
            ' The record values are Objects and are converted implicitly here; a value that cannot
            ' convert throws and ends in the Catch with erg still Nothing.
            ListenTyp = rec.getValue("actDatentyp")
            AutoInsert = rec.getValue("actAutoInsert")
            Kodiert = rec.getValue("actKodiert")
            erg = New ClassAuswahlliste(masken, IDListe, ListenName, Kodiert, ListenTyp, AutoInsert)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Function getAuswahllisteRecord(IDListe As String) As ClassDbRecord
        Dim erg As ClassDbRecord = Nothing
        Try
            erg = actClientSitzung.getAuswahlliste(IDListe)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Overloads Overrides Function getAuswahllisteWerte(liste As ClassAuswahlliste, selektion As String) As ClassDbRecordList
        Dim erg As ClassDbRecordList = Nothing
        Try
            erg = actClientSitzung.getAuswahllisteWerte(liste, selektion)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Builds a short text for one instance by joining the non-empty texts of the definition's
    ''' short-info properties with ", ", so "Meier" and "Berlin" give "Meier, Berlin". An empty ID
    ''' returns "". A failed load gives "Fehler: " plus the ID, no match gives "Nicht gefunden: "
    ''' plus the ID, and a record with only empty texts gives the bare ID.
    ''' </summary>
    Public Overrides Function getKurzinfo(def As ClassObjektDefinition, IDInstanz As String) As String
        Dim erg As String = ""
        Try
            If IDInstanz = "" Then Exit Try
            Dim recs As ClassDbRecordList
            Dim rec As ClassDbRecord
            Dim selString As String
            ' Doubling apostrophes keeps an ID such as O'Neil inside the quoted literal, which
            ' becomes 'O''Neil'.
            selString = "system_ID='" & IDInstanz.Replace("'", "''") & "'"
            ' Only one record is requested, with plain-text values included and deleteAuswahl.alle
            ' passed as the delete filter.
            recs = loadRecordsKurzinfo(def.actIDObjekt, "", selString, "", 1, True, ModulObjTypConst.deleteAuswahl.alle)
            If recs Is Nothing Then
                erg = "Fehler: " & IDInstanz
                Exit Try
            End If
            If recs.Count = 0 Then
                erg = "Nicht gefunden: " & IDInstanz
                Exit Try
            End If
            ' The list is addressed from index 1 here, so this reads the single loaded record.
            rec = recs.getRecord(1)
            For Each eig As ClassObjektEigenschaft In def.getKurzinfoEigenschaften
                ' Text formatting goes through the data folder access of the definition's masks,
                ' which need not be this instance.
                Dim txt As String = def.actMasken.actDatenordnerZugriff.getTextEx(rec, eig)
                If Not txt = "" Then
                    If Not erg = "" Then erg += ", "
                    ' Each part is shortened with cutString before it is appended, so the joined
                    ' text is made of shortened pieces.
                    erg += cutString(txt)
                End If
            Next
            If erg = "" Then erg = IDInstanz
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Overloads Function loadRecordsKurzinfo(IDObjekt As String, gruppenFeld As String, selektion As String, sortierung As String, _
                                       Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False, _
                                       Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.alle) As ClassDbRecordList
        Dim erg As ClassDbRecordList = Nothing
        Try
            erg = actClientSitzung.loadRecordsKurzinfo(IDObjekt, gruppenFeld, selektion, sortierung, maxRecords, inclKlartext, delAuswahl)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Returns Nothing when the session has no definition record for IDObjekt; otherwise the whole
    ''' definition is built from that one record.
    ''' </summary>
    Public Overloads Overrides Function getObjektDefEx(masken As ClassMasken, IDObjekt As String) As ClassObjektDefinition
        Dim erg As ClassObjektDefinition = Nothing
        Try
            Dim rec As ClassDbRecord
            rec = getObjektDefinitionRecord(IDObjekt)
            If rec Is Nothing Then Exit Try
            erg = New ClassObjektDefinition(masken, rec)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Function getObjektDefinitionRecord(IDObjekt As String) As ClassDbRecord
        Dim erg As ClassDbRecord = Nothing
        Try
            erg = actClientSitzung.getObjektDefinitionRecord(IDObjekt)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Loads the property records of the main group's object and binds each new property to that
    ''' group and its masks before adding it through addEigenschaft. A failed load returns Nothing,
    ''' while an empty record list returns an empty collection.
    ''' </summary>
    Public Overloads Overrides Function loadEigenschaften(eigenschaften As ClassObjektEigenschaften) As Collection
        Dim erg As Collection = Nothing
        Try
            Dim recs As ClassDbRecordList
            recs = getEigenschaften(eigenschaften.actDefHauptgruppe.actIDObjekt)
            If recs Is Nothing Then Exit Try

            erg = New Collection
            For Each rec As ClassDbRecord In recs
                Dim eig As ClassObjektEigenschaft
                eig = New ClassObjektEigenschaft(eigenschaften.actDefHauptgruppe.actMasken, eigenschaften.actDefHauptgruppe, rec)
                addEigenschaft(erg, eig)
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Function getEigenschaften(IDObjekt As String) As ClassDbRecordList
        Dim erg As ClassDbRecordList = Nothing
        Try
            erg = actClientSitzung.getEigenschaften(IDObjekt)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Asks the masks for the definition of every derived object ID and discards the results, so
    ''' the call matters only for its effect inside the masks. It returns True even when there are
    ''' no derivations.
    ''' </summary>
    Public Overrides Function loadSons(def As ClassObjektDefinition) As Boolean
        Dim erg As Boolean = False
        Try

            Dim sonsIDObjekte As Collection
            sonsIDObjekte = getAbleitungen(def.actIDObjekt)
            If sonsIDObjekte Is Nothing Then Exit Try

            For Each sonsIDObjekt As String In sonsIDObjekte
                def.actMasken.getObjektDefinition(sonsIDObjekt)
            Next

            erg = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Function getAbleitungen(IDObjekt As String) As Collection
        Dim erg As Collection = Nothing
        Try
            erg = actClientSitzung.getAbleitungen(IDObjekt)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    Public Overloads Overrides Function loadSystemEigenschaften(masken As ClassMasken) As Collection
        Dim erg As Collection = Nothing
        Try
            Dim recsSystemEigenschaften As ClassDbRecordList
            ' System properties are stored under object ID "0".
            recsSystemEigenschaften = getEigenschaften("0")
            If recsSystemEigenschaften Is Nothing Then Exit Try

            erg = New Collection
            For Each rec As ClassDbRecord In recsSystemEigenschaften
                Dim eig As ClassObjektEigenschaft
                ' System properties get no owning definition, so Nothing takes the place of the
                ' main group.
                eig = New ClassObjektEigenschaft(masken, Nothing, rec)
                addEigenschaft(erg, eig)
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' The session fills only the collection that includes group inheritance. The other ByRef
    ''' argument then receives the same collection reference, so a change made through either output
    ''' shows up in both.
    ''' </summary>
    Public Overrides Function getEigenschaftenRechte(IDBenutzerGruppe As String, def As ClassObjektDefinition, ByRef eigenschaftenRechteOhneGruppenErbung As Collection, ByRef eigenschaftenRechteInclGruppenErbung As Collection) As Boolean
        Dim erg As Boolean = False
        Try
            If Not actClientSitzung.getEigenschaftenRechte(IDBenutzerGruppe, def.actIDObjekt, eigenschaftenRechteInclGruppenErbung) Then Exit Try
            eigenschaftenRechteOhneGruppenErbung = eigenschaftenRechteInclGruppenErbung
            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Reads the rights from the definition's own record instead of the session: the open, change,
    ''' delete and insert flags plus the userSelektion filter, wrapped with a fresh GUID.
    ''' </summary>
    Public Overrides Function getDefRechtDirekt(IDBenutzerGruppe As String, def As ClassObjektDefinition, ByRef rechtOhneGruppenErbung As ClassRechtInclSel, ByRef rechtInclGruppenErbung As ClassRechtInclSel) As Boolean
        Dim erg As Boolean = False
        Try
            Dim selektion As String
            Dim recht As ClassRecht
            selektion = nzStr(def.actRecord.getValue("userSelektion"))
            recht = New ClassRecht( _
                def.actRecord.getValue("openRecht"), _
                def.actRecord.getValue("changeRecht"), _
                def.actRecord.getValue("deleteRecht"), _
                def.actRecord.getValue("insertRecht"))
            rechtInclGruppenErbung = New ClassRechtInclSel(newGUID, recht, selektion)
            ' Both outputs point to one ClassRechtInclSel instance, so changing one changes the
            ' other.
            rechtOhneGruppenErbung = rechtInclGruppenErbung
            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

End Class
