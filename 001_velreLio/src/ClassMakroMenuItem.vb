Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra
Imports dalteVio

Public Class ClassMakroMenuItem
    Inherits ClassMenuItem

    Dim actHatUntereinträge As Boolean
    Dim actZeile As ClassObjektRecord
    Dim actMakro As ClassMakro

    Sub New(zeile As ClassObjektRecord, datei As String, bildIndex As String, hatUntereinträge As Boolean, _
            Optional tooltipText As String = "",
            Optional info As String = "")
        ' The header is the explicit info text, or, if that is empty, the file name without folder
        ' and extension.
        MyBase.New(ModulMakroInfo.getInfo(datei, info), bildIndex, tooltipText)

        Try
            actHatUntereinträge = hatUntereinträge

            ' A macro is loaded only when both a record and a file are given; items without a
            ' macro act as submenu containers.
            If zeile Is Nothing Or datei = "" Then
                actMakro = Nothing
            Else
                actMakro = ModulMakro.newMakro(zeile.actApplikation, datei)
                If Not actMakro Is Nothing Then
                    ' An image index from the macro itself overrides the one passed in.
                    If actMakro.actBildIndex <> "" Then
                        setImage(actMakro.actBildIndex)
                    End If
                End If
            End If

            setZeile(zeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassMakroMenuItem_ClickX() Handles Me.ClickX
        Try
            If actZeile Is Nothing Or (actMakro Is Nothing) Then
                Exit Sub
            End If
            Dim tx = getTextelement(FocusManager.GetFocusedElement(Window.GetWindow(Me)))
            If Not tx Is Nothing Then
                ' Saves the focused text input first so that the macro sees its value; if that
                ' save fails, the macro does not run.
                If Not tx.save Then Exit Sub
            End If
            actMakro.execute(actZeile.actApplikation, actZeile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassMakroMenuItem_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles Me.SubmenuOpened
        Try
            If Not actHatUntereinträge Then Exit Sub
            If Me.Items.Count = 0 Then Exit Sub
            ' The exact type check matches only the plain placeholder from clearItems and not
            ' ClassMakroMenuItem children, so the list is built on the first opening after each
            ' record change, not on every opening.
            If Me.Items(0).GetType Is GetType(MenuItem) Then
                Me.Items.Clear()
                Dim mks = ModulMakroInfo.getMakroInfos(actZeile.actApplikation, actZeile.actDefinition)
                If mks Is Nothing Then
                    Me.IsEnabled = False
                Else
                    ' With no macros found, the submenu is disabled rather than left empty.
                    If mks.Count = 0 Then
                        Me.IsEnabled = False
                    Else
                        For Each mk As ClassMakroInfo In mks
                            Dim mkItem As New ClassMakroMenuItem(actZeile, mk.actDatei, mk.actBildIndex, False, "", "")
                            Me.Items.Add(mkItem)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Changing the record resets a container's children to the placeholder, so the next opening
    ''' rebuilds them for the new record.
    ''' </summary>
    Sub setZeile(zeile As ClassObjektRecord)
        Try
            If actZeile Is zeile Then Exit Sub

            actZeile = zeile

            clearItems()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub clearItems()
        Try
            ' A single empty MenuItem makes the item show a submenu arrow, so SubmenuOpened can
            ' fill the real entries later.
            If actZeile Is Nothing Or Not actMakro Is Nothing Then Exit Sub
            Me.Items.Clear()
            Me.Items.Add(New MenuItem)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
