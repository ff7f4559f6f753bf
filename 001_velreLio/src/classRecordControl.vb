' A grid holding the controls of one ClassObjektRecord. When keyboard focus leaves it for an
' element outside this same record control, it hands the focus change to ModulRecordControl so
' that the edited record gets saved. saveOnLostFocus defaults to True, and freeBasis lets derived
' classes release the record.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports dalteVio
Imports dalteVio.ClassObjektRecord
Imports elteTra.ModulMeldung

Public Class ClassRecordControl
    Inherits Grid

    ' Connection
    Public actApplikationUI As ClassApplikationUI

    ''' <summary>
    ''' Because this field is WithEvents, setting it to Nothing in freeBasis also detaches any
    ''' handlers declared with Handles actRecord.
    ''' </summary>
    Public WithEvents actRecord As ClassObjektRecord

    Public actSaveOnLostFocus As Boolean

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord, Optional ByVal saveOnLostFocus As Boolean = True)
        MyBase.New()

        Try
            Me.actApplikationUI = applikationUI
            Me.actRecord = zeile

            Me.actSaveOnLostFocus = saveOnLostFocus

            Me.Focusable = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassRecordControl_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.PreviewLostKeyboardFocus

        Try

            ' Zeilenwechsel -> Zu Korrigierende Daten abspeichern
            If Not Me.actSaveOnLostFocus Or Me.actRecord Is Nothing Then Exit Sub

            ' A focus move between elements of the same record control is not a row change, so
            ' nothing is saved.
            If getRecordControl(DirectCast(e.NewFocus, FrameworkElement)) Is Me Then Exit Sub

            ModulRecordControl.handlePreviewLostKeyboardFocus(e, actRecord)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Protected Sub freeBasis()
        Try
            actRecord = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
