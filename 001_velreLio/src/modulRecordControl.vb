' Saves an edited record when keyboard focus moves to another row in the same window.
' handlePreviewLostKeyboardFocus first saves the text element being left, then the whole record
' through saveRecord. If either save fails, it marks the event handled and puts focus back, so the
' user stays on that row. saveRecord runs update, reload and endEdit, then raises record events
' depending on the outcome.
Imports System.Windows
Imports System.Windows.Input

Imports dalteVio
Imports dalteVio.ClassObjektRecord

Imports elteTra.ModulObjTypConst
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypen

Public Module ModulRecordControl

    Public Sub handlePreviewLostKeyboardFocus(ByVal e As KeyboardFocusChangedEventArgs, ByVal oldRecord As ClassObjektRecord)
        Dim oldWin As Window = Nothing
        Dim newWin As Window = Nothing

        Dim textelement As ClassTextelement
        Dim actTextelementNeu As ClassTextelement
        Dim applikationUI As ClassApplikationUI

        Try

            oldWin = Window.GetWindow(e.OldFocus)
            If Not e.NewFocus Is Nothing Then
                newWin = Window.GetWindow(e.NewFocus)
            End If
            ' A focus change into another window leaves the record untouched. With no new focus
            ' newWin stays Nothing, so the same happens whenever the old element sits in a window.
            If Not oldWin Is newWin Then Exit Sub

            ' Zeilenwechsel -> Zu Korrigierende Daten abspeichern
            If oldRecord Is Nothing OrElse oldRecord.getEditStatus <> typEditStatus.Edit Then Exit Sub

            textelement = getTextelement(DirectCast(e.OldFocus, FrameworkElement))
            If Not textelement Is Nothing Then
                ' The element's own save must succeed before the row is saved.
                If textelement.save = False Then
                    ' Speicherung war nicht erfolgreich?"
                    e.Handled = True
                    e.OldFocus.Focus()
                    Exit Sub
                End If
            End If

            ' neuer Fokus: Ggf. verhindern, dass das Control unsichtbar wird
            ' dadurch kann der Fokus sofort weitergegeben werden
            actTextelementNeu = getTextelement(DirectCast(e.NewFocus, FrameworkElement))
            If Not actTextelementNeu Is Nothing Then
                ' Keeps the target element visible while saveRecord runs; it is reset right after.
                actTextelementNeu.actNotHideOnLeave = True
            End If

            ' Zeile abspeichern
            If Not textelement Is Nothing Then
                ' Takes the application UI from the element being left, otherwise from the new
                ' one.
                applikationUI = textelement.actFormatierung.actApplikationUI
            ElseIf Not actTextelementNeu Is Nothing Then
                applikationUI = actTextelementNeu.actFormatierung.actApplikationUI
            Else
                applikationUI = Nothing
            End If

            Dim gespeichert As Boolean = saveRecord(applikationUI, oldRecord, True, "")

            If Not actTextelementNeu Is Nothing Then
                actTextelementNeu.actNotHideOnLeave = False
            End If

            If gespeichert = False Then
                ' Probleme mit der Abspeicherung. Den Focus behalten
                e.Handled = True
                ' Resets the target element's content before focus returns to the old element.
                If Not actTextelementNeu Is Nothing Then actTextelementNeu.initContent(Nothing)
                If e.OldFocus.IsKeyboardFocusWithin = False Then e.OldFocus.Focus()
            End If


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to save (no record, or not in edit) or the save
    ''' completes. Returns False when update returns False; endEdit is then never reached.
    ''' </summary>
    Public Function saveRecord(ByVal applikationUI As ClassApplikationUI,
                               ByVal record As ClassObjektRecord, Optional ByVal inclAbfrage As Boolean = True,
                               Optional ByVal protokollInfo As String = "") As Boolean
        Dim RTVal As Boolean = False

        Try

            If record Is Nothing Then
                RTVal = True
                Return RTVal
            End If
            If record.getEditStatus <> typEditStatus.Edit Then
                RTVal = True
                Return RTVal
            End If

            Dim neu As Boolean

            Dim flagModifyRec As Boolean
            ' Read before update, so the branch below sees whether the record was new before
            ' saving.
            neu = record.isNew

            If inclAbfrage Then
                ' The caller's request for a confirmation stands only if the global user option
                ' System/RequestBeforeSave also allows it.
                inclAbfrage = CBool(record.actApplikation.getGlobalUserOption("System", "RequestBeforeSave", dbFeldTyp.typJaNein, True, False))
            End If

            If record.update(protokollInfo, True, inclAbfrage, True, True) = False Then
                Return RTVal
            End If

            ' Taken after update; it decides how reload treats the record and which events follow.
            flagModifyRec = record.isChanged Or record.isNew

            record.reload(flagModifyRec)

            record.endEdit()

            If Not flagModifyRec Then
                raiseInsertEvents(applikationUI, record)
            Else
                If neu Then
                    record.raiseRecordNeuVerworfen()
                End If
            End If

            RTVal = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return RTVal

    End Function

End Module
