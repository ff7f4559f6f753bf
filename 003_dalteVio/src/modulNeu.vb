' Builds the list of object definitions that new records can be created from, and inserts
' sub-records from a template record. getRelationsDefListe walks a parent definition's relation
' properties marked isNeuRelation. It hands each child definition to getDefListe, which recurses
' through group definitions into their visible derivations and adds one ClassNeuDef per chosen
' definition to a shared sorted list. Option Compare Text makes the string comparisons here ignore
' case, such as the "system_ID" check.
Option Compare Text

Imports elteTra

Public Module ModulNeu

    ''' <summary>
    ''' The functions below take a parameter of the same name, which shadows this constant inside
    ''' them.
    ''' </summary>
    Public Const limitNeuAbleitungen As Integer = 20

    Public Function getRelationsDefListe(applikation As ClassApplikation, vaterDef As elteTra.ClassObjektDefinition, limitNeuAbleitungen As Integer) As ClassSortedList

        Dim objEigenschaft As elteTra.ClassObjektEigenschaft
        Dim childDef As elteTra.ClassObjektDefinition
        Dim relationsEigenschaften As Collection
        Dim liste As ClassSortedList = Nothing

        getRelationsDefListe = Nothing
        Try

            ' If this collection is Nothing the result is Nothing; otherwise the result is a list,
            ' which may be empty.
            relationsEigenschaften = vaterDef.getRelationenEigenschaften()
            If Not relationsEigenschaften Is Nothing Then

                liste = New ClassSortedList()
                For Each objEigenschaft In relationsEigenschaften

                    If objEigenschaft.isNeuRelation Then

                        childDef = objEigenschaft.getUnterObjektDefinition(Nothing)
                        getDefListe(applikation, childDef, liste, limitNeuAbleitungen, objEigenschaft, objEigenschaft.actBezeichnung)

                    End If

                Next

            End If

            getRelationsDefListe = liste
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Sub getDefListe(applikation As ClassApplikation, def As elteTra.ClassObjektDefinition, liste As ClassSortedList, limitNeuAbleitungen As Integer, Optional eigenschaft As elteTra.ClassObjektEigenschaft = Nothing, Optional info As String = "")

        Dim ableitungen As Collection
        Dim neuDef As ClassNeuDef
        Dim key As String


        Try

            ' A definition without insert permission is skipped together with all its derivations.
            If Not applikation.getRechtEinfügen(def) Then Exit Sub

            ' And binds tighter than Or, so an entry is added for a non-group or for a group with
            ' more derivations than a positive limit. With limit 20, a group of 25 is listed as
            ' itself and a group of 5 is expanded. A limit of 0 or less always expands groups.
            If Not def.actIsGroup Or limitNeuAbleitungen > 0 And anzahlAbleitungen(def) > limitNeuAbleitungen Then

                neuDef = New ClassNeuDef(def, eigenschaft, info)

                ' The key joins display text, object ID and, when present, the property ID, so
                ' keys differ per property.
                key = neuDef.actInfo & "/" & def.actIDObjekt
                If Not eigenschaft Is Nothing Then key = key & "/" & eigenschaft.actID
                liste.addX(neuDef, key)

            Else

                ableitungen = def.getAbleitungen()
                For Each def In ableitungen

                    If Not def.actHideDerivation And Not (def.actArchiv) And Not (def.actUserHidden) Then

                        ' With a property the text becomes "Property: Derivation". Without one,
                        ' the caller's info passes down unchanged, and an empty info makes
                        ' ClassNeuDef use the definition's name.
                        If Not eigenschaft Is Nothing Then info = eigenschaft.actBezeichnung & ": " & def.actBezeichnung
                        getDefListe(applikation, def, liste, limitNeuAbleitungen, eigenschaft, info)

                    End If

                Next

            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Function insertUnterdatensätze(applikation As ClassApplikation, records As ClassObjektRecordset, masterRecordUnterdatensatz As ClassObjektRecord, fortschritt As elteTra.ClassFortschritt) As Boolean

        Dim record As ClassObjektRecord
        Dim neuRecord As ClassObjektRecord
        Dim index As Integer = 0

        insertUnterdatensätze = False
        Try

            Dim definitionUnterdatensatz As elteTra.ClassObjektDefinition = masterRecordUnterdatensatz.actDefinition

            For Each record In records

                index = index + 1
                ' A False from the progress update ends the loop and returns False.
                If Not fortschritt.update(index, "Unter-Datensätze einfügen: " & index & "/" & records.Count) Then
                    Exit Function
                End If

                neuRecord = masterRecordUnterdatensatz.kopie()

                ' The address field gets the source record's ID address unless it is the system ID
                ' field itself. Fields and the reference are filled before recalcFormeln, so the
                ' formulas see them.
                If Not neuRecord.actDefinition.actAdressFeld = "system_ID" Then neuRecord.setValue(neuRecord.actDefinition.actAdressFeld, getIDAdresse(record), True)

                bezugBefüllen(neuRecord, record, False, False)

                neuRecord.recalcFormeln()

                ' The first failed update stops the loop and returns False.
                If Not neuRecord.update("Unter-Datensätze einfügen", True) Then Exit Function

            Next
            insertUnterdatensätze = True
        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Function anzahlAbleitungen(def As elteTra.ClassObjektDefinition) As Integer

        Dim ableitungen As Collection
        anzahlAbleitungen = 0
        Try

            ' Non-groups, and groups without a derivation collection, count as 0.
            If Not def.actIsGroup Then Exit Function

            ableitungen = def.getAbleitungen()
            If ableitungen Is Nothing Then Exit Function

            anzahlAbleitungen = ableitungen.Count


        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Class ClassNeuDef

        Public actDef As elteTra.ClassObjektDefinition
        Public actEigenschaft As elteTra.ClassObjektEigenschaft
        Public actInfo As String

        Public Sub New(def As elteTra.ClassObjektDefinition, eigenschaft As elteTra.ClassObjektEigenschaft, info As String)

            Try

                actDef = def
                actEigenschaft = eigenschaft
                If info = "" Then

                    actInfo = def.actBezeichnung

                Else

                    actInfo = info

                End If

            Catch ex As Exception
                showError(ex)
            End Try

        End Sub

    End Class

End Module
