' Provides file and folder selection that switches between the local dialogs and
' FormularDateiauswahl, depending on whether the data folder is remote. It also raises insert
' events for the relation fields of a record. Both selection helpers return an empty string on
' cancel or error. raiseInsertEvents walks the record's default properties and passes each filled
' relation value, with its matching related property, to the UI object.
Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio
Imports dalteVio.ModulObjektDefinitionEx

Public Module ModulAppSonstiges

    ''' <summary>
    ''' In the remote branch, filterIndex is written back only when a file was chosen. defaultEndung
    ''' is handled here in the local branch and passed on to the form in the remote branch.
    ''' </summary>
    Public Function DateiAuswahlEx(applikationUI As ClassApplikationUI,
                                   flagSave As Boolean,
                                   title As String,
                                   verzeichnis As String,
                                   dateiName As String,
                                   Optional DialogFilter As String = "",
                                   Optional ByRef filterIndex As Int32 = 0,
                                   Optional OverwritePrompt As Boolean = True,
                                   Optional vaterFrm As Window = Nothing,
                                   Optional defaultEndung As String = "") As String

        Dim ergDatei As String = ""

        Try
            If Not (applikationUI.actApplikation.actDatenordnerPfad.isRemote) Then
                ergDatei = DateiAuswahl(flagSave, title, verzeichnis, dateiName, DialogFilter, filterIndex, OverwritePrompt, vaterFrm)
                ' Exit Try jumps to the Return with ergDatei still empty.
                If ergDatei = "" Then Exit Try

                'Wenn keine Endung angegeben wurde und eine defaultEndung übergeben wurde: Default-Endung anhängen
                If flagSave AndAlso defaultEndung <> "" AndAlso getExtension(ergDatei) = "" Then ergDatei &= "." & defaultEndung

            Else
                ' getFolderEx uses the same form with True in the eighth position and no filter.
                Dim frm As New FormularDateiauswahl(applikationUI, title, dateiName, DialogFilter, filterIndex, verzeichnis, flagSave, False, defaultEndung)

                openForm(frm, vaterFrm)

                If frm.actErgDatei = "" Then Exit Try
                filterIndex = frm.actFilterIndex

                ergDatei = frm.actErgDatei
            End If


        Catch ex As Exception
            showError(ex)
        End Try

        Return ergDatei

    End Function


    ''' <summary>
    ''' Mirrors DateiAuswahlEx for folders; it returns "" if the user cancels or an exception is
    ''' caught.
    ''' </summary>
    Public Function getFolderEx(applikationUI As ClassApplikationUI,
                                title As String,
                                verzeichnis As String,
                                Optional vaterFrm As Window = Nothing) As String
        Dim ergOrdner As String = ""

        Try
            If Not (applikationUI.actApplikation.actDatenordnerPfad.isRemote) Then
                ergOrdner = getFolder(vaterFrm, title, verzeichnis)
            Else
                Dim frm As New FormularDateiauswahl(applikationUI, title, "", "", 0, verzeichnis, False, True, "")

                openForm(frm, vaterFrm)

                If frm.actErgDatei = "" Then Exit Try

                ergOrdner = frm.actErgDatei
            End If


        Catch ex As Exception
            showError(ex)
        End Try

        Return ergOrdner

    End Function


    ''' <summary>
    ''' A missing UI object makes this a no-op.
    ''' </summary>
    Public Sub raiseInsertEvents(applikationUI As ClassApplikationUI, record As ClassObjektRecord)
        Try
            If applikationUI Is Nothing Then Exit Sub

            Dim eigenschaften As Collection = record.actDefinition.getDefaultEigenschaften

            For Each eig As ClassObjektEigenschaft In eigenschaften
                ' Only relation-type properties that are either shown as a relation or bound to an
                ' object field are considered.
                If eig.actTyp = eigenschaftTyp.relation AndAlso (eig.actShowAlsRelation Or eig.actObjektFeld <> "") Then
                    Dim value As String = nzStr(record.getValue(eig))

                    'Wenn Wert belegt ist: Prüfen, ob Relation vorliegt
                    If value <> "" Then
                        ' The related definition can depend on the record itself; if none is
                        ' found, the property is skipped.
                        Dim unterDef As ClassObjektDefinition = eig.getUnterObjektDefinition(record.actRecord.actRecord)

                        If unterDef IsNot Nothing Then
                            ' Looks up the property on the related definition that points back to
                            ' this record's definition through eig.actGebundenAn; an event is
                            ' raised only if that property exists.
                            Dim unterEig As ClassObjektEigenschaft = findEigenschaftRelation(unterDef, record.actDefinition, eig.actGebundenAn)
                            If unterEig IsNot Nothing Then applikationUI.raiseInsertRelationRecord(unterDef, unterEig, value, record)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Module
