' A single entry of ClassDataCollectionCtl that keeps the list's trailing blank entry in place.
' Editing the last entry appends a new blank one, and Delete removes any entry but the last.
Imports System.Windows.Input
Imports elteTra

''' <summary>
''' Ein Eintrag in ClassDataCollectionCtl.
''' </summary>
Public Class ClassDataCollectionItem
    Inherits ClassTextelement

    Public actDataCollectionCtl As ClassDataCollectionCtl

    Public Sub New(ByVal dataCollectionCtl As ClassDataCollectionCtl, ByVal daten As Object, Optional showAlwaysControl As Boolean = False)
        MyBase.New(dataCollectionCtl.actFormatierung, Nothing, daten, showAlwaysControl)

        actDataCollectionCtl = dataCollectionCtl

    End Sub

    Private Sub ClassDataCollectionItem_changedx() Handles Me.changedx

        Try

            ' Only the last entry, the blank one, reacts. Clearing actShowAlwaysControl first
            ' turns it into an ordinary entry before the next blank one is added.
            If actDataCollectionCtl.getEintrag(actDataCollectionCtl.Items.Count) Is Me = True Then

                actShowAlwaysControl = False
                Call actDataCollectionCtl.addNew()

            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Private Sub ClassDataCollectionItem_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        Try

            If e.Key = Key.Delete Then
                ' The trailing blank entry cannot be deleted, so the list always keeps a place for
                ' new input.
                If actDataCollectionCtl.getEintrag(actDataCollectionCtl.Items.Count) Is Me = True Then Exit Sub
                Call actDataCollectionCtl.Items.Remove(Me)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

End Class
