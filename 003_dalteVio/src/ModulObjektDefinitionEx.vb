Option Compare Text

Imports elteTra
Imports elteTra.ModulMeldung

''' <summary>
''' Extension methods on ClassObjektDefinition. Each one catches its own exceptions, reports them
''' through showError and returns its default (False or Nothing). A caller therefore cannot tell
''' "not found" apart from "failed".
''' </summary>
Public Module ModulObjektDefinitionEx
    ''' <summary>
    ''' enthält Funktionen, die direkt auf der Klasse ClassObjektDefinition arbeiten [-> EIGENSCHAFTS-SUCHEN]
    ''' </summary>

#Region "Eigenschaft suchen:"
    ''' <summary>
    ''' findet Relation-Eigenschaft nach einer bestimmten Verschlüsselung
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="nachDef"></param>
    ''' <param name="nachFeld"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function findEigenschaftRelation(def As ClassObjektDefinition, nachDef As ClassObjektDefinition, nachFeld As String) As ClassObjektEigenschaft
        Dim actDef As ClassObjektDefinition
        Dim result As ClassObjektEigenschaft = Nothing

        Try
            Dim liste As Collection = def.getRelationenEigenschaften
            If liste Is Nothing Then Exit Try
            For Each eigenschaft As ClassObjektEigenschaft In liste
                actDef = eigenschaft.getUnterObjektDefinition()
                ' Option Compare Text makes the nachFeld comparison case-insensitive. The first
                ' property in list order that passes both tests is returned.
                If nachDef.istAbleitung(actDef) AndAlso eigenschaft.actRelationNachFeld = nachFeld Then
                    result = eigenschaft : Exit Try
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' gibt es die angegebene Relation in der Objekt-Hierarchie der angegebenen Definition?
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="basisDef"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function hatRelationInklAbleitungen(def As ClassObjektDefinition, basisDef As ClassObjektDefinition) As Boolean
        Dim result As Boolean = False

        Try
            Dim liste As Collection = def.getRelationenEigenschaften
            If liste Is Nothing Then Exit Try
            For Each eigenschaft As ClassObjektEigenschaft In liste
                ' The direction is reversed compared with findEigenschaftRelation: here the
                ' relation target is tested with istAbleitung(basisDef). Only the direct relation
                ' properties of def are checked.
                If eigenschaft.getUnterObjektDefinition().istAbleitung(basisDef) Then result = True : Exit Try
            Next
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' gibt es die angegebene Relation in der Objekt-Hierarchie der angegebenen Definition?
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="IDObjekt"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function hatRelation(def As ClassObjektDefinition, IDObjekt As String) As Boolean
        Dim result As Boolean = False

        Try
            Dim obDef As ClassObjektDefinition = def.actMasken.getObjektDefinition(IDObjekt)
            If obDef Is Nothing Then Exit Try
            ' obDef is a ClassObjektDefinition, so this calls the other overload, not itself.
            result = hatRelation(def, obDef)
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' gibt es die angegebene Relation in der Objekt-Hierarchie der angegebenen Definition?
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="suchDef"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function hatRelation(def As ClassObjektDefinition, suchDef As ClassObjektDefinition) As Boolean
        Dim result As Boolean = False

        Try
            ' This is the two-argument search, not the three-argument findEigenschaftRelation
            ' above.
            result = Not def.findEigenschaftRelation(suchDef) Is Nothing
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' gibt es Relationen ?
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="nurNeu"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function hatRelationen(def As ClassObjektDefinition, Optional nurNeu As Boolean = False) As Boolean
        Dim result As Boolean = False

        Try
            Dim liste As Collection = def.getRelationenEigenschaften
            If liste Is Nothing Then Exit Try
            For Each eigenschaft As ClassObjektEigenschaft In liste
                ' With nurNeu the loop skips relations that are not new and returns True at the
                ' first new one. Without it, any relation gives True. An empty or missing list
                ' gives False.
                If nurNeu Then
                    result = eigenschaft.isNeuRelation
                Else
                    result = True
                End If
                If result Then Exit Try
            Next
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' findet Relation-Eigenschaft inkl.Ableitungen gewünschter Definition anhand Bezeichnung
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="bezeichnung"></param>
    ''' <param name="relationDef"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function findRelationInclAbleitungen(def As ClassObjektDefinition, bezeichnung As String, ByRef relationDef As ClassObjektDefinition) As ClassObjektEigenschaft
        Dim result As ClassObjektEigenschaft = Nothing

        Try
            Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaftPlatzhalter(bezeichnung)
            'eigene Suche:
            If Not eigenschaft Is Nothing AndAlso eigenschaft.actTyp = eigenschaftTyp.Relation Then 'Relation
                relationDef = eigenschaft.getUnterObjektDefinition()
                result = eigenschaft
            Else
                'Suche in Relationen-Eigenschaften und deren Ableitungen:
                Dim liste As Collection = def.getRelationenEigenschaften
                If liste Is Nothing Then Exit Try
                ' eigenschaft is reused as the loop variable. If nothing matches, the last
                ' iteration leaves relationDef as Nothing. If the list is missing, relationDef
                ' keeps the caller's value.
                For Each eigenschaft In liste
                    relationDef = findAbleitung(eigenschaft.getUnterObjektDefinition(), bezeichnung)
                    If Not relationDef Is Nothing Then result = eigenschaft : Exit Try
                Next
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' findet Relation-Eigenschaft inkl.Ableitungen gewünschter Definition anhand Bezeichnung
    ''' </summary>
    ''' <param name="def"></param>
    ''' <param name="bezeichnung"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function findAbleitung(def As ClassObjektDefinition, bezeichnung As String) As ClassObjektDefinition
        Dim result As ClassObjektDefinition = Nothing

        Try
            'eigene Suche:
            If def.actBezeichnung = bezeichnung Or def.actInterneBezeichnung = bezeichnung Then
                result = def
                Exit Try
            Else
                'Suche in Ableitungen und deren Ableitungen:
                Dim liste As Collection = def.getAbleitungen
                If liste Is Nothing Then Exit Try
                For Each defAbleit As ClassObjektDefinition In liste
                    result = findAbleitung(defAbleit, bezeichnung)
                    If Not result Is Nothing Then Exit Try
                Next
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return result
    End Function

#End Region

#Region "Ermittlung Bedingung-Gebunden_An:"
    ''' <summary>
    ''' ermittelt Eigenschaft, an die die *Bedingung gebunden* ist (obj bzw. abl)
    ''' </summary>
    ''' <param name="def">Definition bzw. Ableitung</param>
    ''' <param name="bedingung"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function getBedingungEigenschaft(def As ClassObjektDefinition, bedingung As ClassBedingung) As ClassObjektEigenschaft
        Dim eigenschaft As ClassObjektEigenschaft = Nothing

        Try
            eigenschaft = def.findEigenschaft(bedingung.actGebundenAn, True)
        Catch ex As Exception
            showError(ex)
        End Try

        Return eigenschaft
    End Function

#End Region

#Region "Liste aller Ableitungen:"
    ''' <summary>
    ''' Hole alle Ableitungen:
    ''' </summary>
    ''' <param name="def"></param>
    <Runtime.CompilerServices.Extension>
    Public Function getAllAbleitungen(def As ClassObjektDefinition) As Collection
        ' The result holds the definition itself first, then all derivations depth-first, keyed by
        ' actIDObjekt.
        Dim liste As New Collection

        Try
            doGetAllAbleitungen(def, liste)
        Catch ex As Exception
            showError(ex)
        End Try
        Return liste
    End Function

    Private Sub doGetAllAbleitungen(def As ClassObjektDefinition, liste As Collection)
        Dim ableitungenListe As Collection
        Try
            ' Adding a key that already exists throws. The catch reports it and skips that
            ' branch's derivations, while the caller's loop continues with the next sibling.
            liste.Add(def, def.actIDObjekt)
            ableitungenListe = def.getAbleitungen
            If ableitungenListe Is Nothing Then Exit Sub
            For Each defAbleit As ClassObjektDefinition In ableitungenListe
                doGetAllAbleitungen(defAbleit, liste)
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
#End Region

End Module
