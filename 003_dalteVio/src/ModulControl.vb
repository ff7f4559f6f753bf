' Provides helpers for WPF controls and windows. It includes a hover effect that enlarges a
' control around its centre and later restores it, a walk up the element tree to test containment,
' a password prompt built on FormularInputBox, and a window icon loader. Errors go to
' ModulMeldung.showError, except in getCtlParent, which silently returns Nothing.
Option Compare Text
Imports elteTra
Imports System.Windows

Public Module ModulControl

    Public Sub animateMouseEnter(ByVal ctl As FrameworkElement)
        Dim x, y As Double
        Dim vergrößerung As Double = 0.25

        Try
            If ctl Is Nothing Then Return
            ' Scaling by 1.25 alone would grow the control right and down. Shifting it by half the
            ' extra size keeps the centre fixed, e.g. a 100×40 control moves by 12.5 and 5.
            x = ctl.ActualWidth * vergrößerung / 2
            y = ctl.ActualHeight * vergrößerung / 2
            ctl.RenderTransform = New System.Windows.Media.MatrixTransform(1 + vergrößerung, 0, 0, 1 + vergrößerung, -x, -y)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub animateMouseLeave(ByVal ctl As FrameworkElement)
        Try
            If ctl Is Nothing Then Return
            ' The identity matrix undoes the hover transform.
            ctl.RenderTransform = New System.Windows.Media.MatrixTransform(1, 0, 0, 1, 0, 0)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Function istUnterControl(ByVal hauptControl As FrameworkElement, ByVal unterControl As FrameworkElement) As Boolean
        Dim ok As Boolean = False
        Try
            ' The start control itself counts, so a control is its own sub-control. The walk ends
            ' when getCtlParent yields Nothing.
            While Not unterControl Is Nothing
                If unterControl Is hauptControl Then
                    ok = True
                    Exit While
                End If
                unterControl = getCtlParent(unterControl)
            End While
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return ok
    End Function
    Public Function getCtlParent(ByVal ctl As FrameworkElement) As FrameworkElement
        getCtlParent = Nothing
        Try
            getCtlParent = ctl.Parent
            If getCtlParent IsNot Nothing Then Return getCtlParent
            ' An element with no logical Parent falls back to TemplatedParent. Any failure,
            ' including a Nothing ctl, leaves the result Nothing.
            getCtlParent = ctl.TemplatedParent
        Catch ex As Exception
        End Try
    End Function

    Public Function aBPasswortBox(ByVal info As String, Optional ByVal Titel As String = "", Optional ByVal vaterFrm As Window = Nothing, Optional ByVal gültigeKennwörter As Collection = Nothing, Optional ByRef rückgabeWert As String = "", Optional ByRef isEntwickler As Boolean = False) As Boolean
        aBPasswortBox = False
        Try
            Dim frm As FormularInputBox

            frm = New FormularInputBox(Titel, info, "", True, gültigeKennwörter)
            openForm(frm, vaterFrm, True)
            ' The results are read from the form after openForm returns, and an empty entry gives
            ' False.
            isEntwickler = frm.actIsEntwickler
            rückgabeWert = frm.actEingabe
            aBPasswortBox = (rückgabeWert <> "")
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function getWindowIcon(ByVal bildindex As String) As System.Windows.Media.Imaging.BitmapFrame
        getWindowIcon = Nothing
        Try
            ' checkIconDatei yields a component path such as
            ' "/dalteVio;component/Resources/...", which becomes an application pack
            ' URI here.
            Dim image As String = "pack://application:,,," & ModulIcons.checkIconDatei(bildindex)

            ' If creating the frame fails, the error is reported and Nothing is returned.
            getWindowIcon = System.Windows.Media.Imaging.BitmapFrame.Create(New System.Uri(image, UriKind.RelativeOrAbsolute))
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
End Module
