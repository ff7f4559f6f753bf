' Keeps lazily filled caches of object definitions, selection lists and system properties, loading
' missing entries through the data-folder access object passed to the constructor.
' getObjektDefinition loads a definition, caches it, then links it to its base definition and main
' group, which may load further definitions recursively. Lookups by ID follow Option Compare Text,
' so ID comparisons ignore case. reset drops all three caches so later calls load afresh. Errors
' are reported through showError and the caller gets Nothing.
Option Compare Text


Public Class ClassMasken

    Public actDatenordnerZugriff As ClassDatenordnerZugriff

    Sub New(datenordnerZugriff As ClassDatenordnerZugriff)
        Try
            actDatenordnerZugriff = datenordnerZugriff
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Sub reset()
        Try
            ' Object definitions are replaced under the same lock that getObjektDefinition holds,
            ' so a reset cannot swap the collection in the middle of a recursive load.
            SyncLock actObjektDefLock
                actObjektDefinitionen = New Collection
            End SyncLock
            actAuswahllisten = New Collection
            ' Setting this to Nothing makes the next getSystemEigenschaften call load the
            ' properties again.
            actSystemEigenschaften = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public actObjektDefinitionen As New Collection
    Public actAuswahllisten As New Collection
    Public actSystemEigenschaften As Collection = Nothing
    Private actSystemPropLock As New Object
    Private actObjektDefLock As New Object

    Public Function getObjektDefinition(IDObjekt As String, Optional mitMeldung As Boolean = True, Optional info As String = "") As ClassObjektDefinition
        getObjektDefinition = Nothing
        Try

            ' The lock covers the whole recursive resolution in doGetObjektDefinition. Base and
            ' main-group lookups run on the same thread and call doGetObjektDefinition directly,
            ' so they do not take the lock again.
            SyncLock actObjektDefLock
                getObjektDefinition = doGetObjektDefinition(IDObjekt, mitMeldung, info)
            End SyncLock

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Private Function doGetObjektDefinition(IDObjekt As String, mitMeldung As Boolean, info As String) As ClassObjektDefinition
        doGetObjektDefinition = Nothing
        Try
            ' Empty and "0" IDs return Nothing without a message, so a missing base or main group
            ' written as "0" is reported only by the caller's own message.
            If IDObjekt = "" Or IDObjekt = "0" Then Exit Function

            Dim definition As ClassObjektDefinition = findObjektDefinition(IDObjekt)
            If definition Is Nothing Then

                definition = actDatenordnerZugriff.getObjektDefEx(Me, IDObjekt)
                If definition Is Nothing Then
                    If mitMeldung Then
                        Dim meldung As String = "Objekt '{Info1}' nicht gefunden!"
                        If (info <> "") Then meldung = meldung & " (" & info & ")"
                        aBMsgBox(meldung, IDObjekt, "", "", False, System.Windows.MessageBoxImage.None, False)
                    End If
                    Exit Function
                Else

                    ' Objekt noch nicht im Cache!!! ==>jetzt erst in den Cache 
                    actObjektDefinitionen.Add(definition, IDObjekt)

                    ' jetzt die Basis-Datan herstellen
                    ' Ableitung
                    If definition.actIDBasisObjekt = "" Then
                        definition.actAbleitungVater = Nothing
                        definition.actRootObjekt = definition
                    Else
                        ' Resolving the base always shows a message when the base is not found,
                        ' whatever the caller passed for mitMeldung.
                        Dim parentDefinition As ClassObjektDefinition = doGetObjektDefinition(definition.actIDBasisObjekt, True, "getCacheObjektDefinition/ableitungVaterDef")
                        If parentDefinition Is Nothing Then
                            aBMsgBox("Erwarte Vater-Definition '{Info1}' für '{Info2}'", definition.actIDBasisObjekt, definition.actBezeichnung, "", False, System.Windows.MessageBoxImage.None, False)
                            ' If the base is missing, the definition is kept and treated as its
                            ' own root instead of failing the whole lookup.
                            definition.actAbleitungVater = Nothing
                            definition.actRootObjekt = definition
                        Else
                            parentDefinition.insertAbleitung(definition)
                            definition.actAbleitungVater = parentDefinition

                            ' Bearbeitung updaten
                            definition.vonVaterErben()
                        End If
                    End If
                    ' Hauptgruppe 
                    If definition.actIDHauptGruppe = definition.actIDObjekt Then
                        definition.actHauptGruppe = definition
                    Else
                        definition.actHauptGruppe = doGetObjektDefinition(definition.actIDHauptGruppe, True, "getCacheObjektDefinition/hauptGruppe")
                        If definition.actHauptGruppe Is Nothing Then
                            aBMsgBox("Erwarte Haupt-Gruppe '{Info1}' für '{Info2}'", definition.actIDHauptGruppe, definition.actBezeichnung, "", False, System.Windows.MessageBoxImage.None, False)
                            ' If the main group is missing, the definition falls back to being its
                            ' own main group, and its own form order, list order and properties
                            ' stay unchanged.
                            definition.actHauptGruppe = definition
                        Else
                            ' formOrder übertragen
                            definition.actFormOrder = definition.actHauptGruppe.actFormOrder
                            ' listOrder übertragen
                            definition.actListOrder = definition.actHauptGruppe.actListOrder
                            ' eigenschaften
                            definition.actEigenschaften = definition.actHauptGruppe.actEigenschaften
                        End If
                    End If

                End If
            End If

            doGetObjektDefinition = definition
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Reads the cache only and never loads. Unlike getObjektDefinition, it does not take the
    ''' definition lock.
    ''' </summary>
    Public Function findObjektDefinition(IDObjekt As String) As ClassObjektDefinition
        findObjektDefinition = Nothing
        Try

            If IDObjekt = "" Then
                Exit Function
            ElseIf actObjektDefinitionen.Contains(IDObjekt) = False Then
                Exit Function
            Else
                findObjektDefinition = DirectCast(actObjektDefinitionen(IDObjekt), ClassObjektDefinition)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function getSystemEigenschaften() As Collection
        getSystemEigenschaften = Nothing
        Try

            SyncLock actSystemPropLock
                If actSystemEigenschaften Is Nothing Then
                    ' The properties are loaded at most once per cache lifetime. If the loader
                    ' returns Nothing, the next call tries again.
                    actSystemEigenschaften = actDatenordnerZugriff.loadSystemEigenschaften(Me)
                End If
            End SyncLock

            getSystemEigenschaften = actSystemEigenschaften
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getAuswahlliste(IDListe As String) As ClassAuswahlliste
        getAuswahlliste = Nothing
        Try

            If IDListe = "" Then Exit Function

            Dim liste As ClassAuswahlliste
            ' The lock is held on the cache collection itself. After reset replaces that
            ' collection, callers lock the new instance.
            SyncLock actAuswahllisten
                liste = findAuswahlliste(IDListe)
                If liste Is Nothing Then
                    liste = actDatenordnerZugriff.getAuswahllisteEx(Me, IDListe)
                    ' A list that cannot be loaded is neither cached nor reported, so every later
                    ' call tries to load it again.
                    If liste Is Nothing Then Exit Function
                    actAuswahllisten.Add(liste, IDListe)
                End If
            End SyncLock

            getAuswahlliste = liste
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Private Function findAuswahlliste(IDListe As String) As ClassAuswahlliste
        findAuswahlliste = Nothing
        Try

            If IDListe = "" Then
                Exit Function
            ElseIf actAuswahllisten.Contains(IDListe) = False Then
                Exit Function
            Else
                findAuswahlliste = DirectCast(actAuswahllisten(IDListe), ClassAuswahlliste)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Class
