' Tests whether controls lie vertically within a main control's visible height. Calling update
' raises checkVisiblity, so subscribers can check their own controls with isVisible against the
' stored main control.
Imports System.Windows
Imports elteTra

Public Class ClassVirtualisierung

    Public Event checkVisiblity()

    Public WithEvents actMainCtl As FrameworkElement

    Public Sub New(ByVal mainCtl As FrameworkElement)
        Try
            Me.actMainCtl = mainCtl
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub update()
        Try
            RaiseEvent checkVisiblity()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Function isVisible(ByVal ctl As FrameworkElement) As Boolean
        Dim retValue As Boolean = False
        Try
            'Pos
            Dim newPos As New Point(0, 0)
            ' TranslatePoint maps the control's top-left corner into the main control's
            ' coordinates. It throws when the two share no visual tree, and that case ends here
            ' with False.
            newPos = ctl.TranslatePoint(newPos, actMainCtl)
            Dim dy As Double = ctl.ActualHeight
            'Sichtbarkeit bestimmen
            retValue = (((newPos.Y + dy) >= 0) And ((newPos.Y) <= actMainCtl.ActualHeight))
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return retValue
    End Function

End Class
