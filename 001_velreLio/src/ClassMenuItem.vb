' Option Compare Text makes string comparisons such as bildIndex = "" ignore case.
Option Compare Text

Imports System.Windows.Controls
Imports dalteVio
Imports elteTra

Public Class ClassMenuItem
    Inherits MenuItem
    ''' <summary>
    ''' Parameterless click event, raised by actMenuItem_Click only after its source check.
    ''' </summary>
    Public Event ClickX()
    Private actImage As ClassImage = Nothing

    Public Sub New(ByVal info As String, ByVal bildIndex As String, Optional ByVal tooltipText As String = "")

        Try
            Me.Header = info
            setImage(bildIndex)
            ' The item cannot take keyboard focus.
            Me.Focusable = False
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub setImage(ByVal bildIndex As String)

        Try

            ' An empty key removes the icon. Icon and actImage both become Nothing, so the hover
            ' handlers then receive Nothing.
            If bildIndex = "" Then
                actImage = Nothing
            Else
                actImage = New ClassImage(bildIndex, 16, 16, True)
                ' Width and height are fixed at 16 and the image stretches to fill them, so icons
                ' of other sizes still render at 16x16.
                actImage.Stretch = System.Windows.Media.Stretch.Fill
                actImage.Width = 16
                actImage.Height = 16
            End If
            Me.Icon = actImage
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Property text() As String
        Get
            ' The header is an Object, so it is converted to a string with nzStr.
            Return ModulDatentypenSystem.nzStr(Me.Header)
        End Get
        Set(ByVal value As String)
            Me.Header = value
        End Set
    End Property

    Private Sub actMenuItem_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter

        Try
            dalteVio.ModulControl.animateMouseEnter(actImage)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actMenuItem_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave

        Try
            dalteVio.ModulControl.animateMouseLeave(actImage)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Private Sub actMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Click

        Try
            ' Click is a routed event that bubbles up from nested menu items, so without this
            ' check a parent would also raise ClickX when a child is clicked.
            If e.OriginalSource IsNot Me Then
                Exit Sub
            End If
            RaiseEvent ClickX()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
