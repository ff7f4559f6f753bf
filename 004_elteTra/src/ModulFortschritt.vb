''' <summary>
''' An abstract progress reporter plus a helper that ends one. Subclasses supply display and
''' cancellation through updateBasis, updateCount, ende, reset and actOffset. update forwards to
''' updateBasis, optionally throttled, and returns False once actAbbruch is set.
''' </summary>
Public MustInherit Class ClassFortschritt
    Public actAnzahl As Double = 0
    Public actAbbruch As Boolean = False
    Private zeitstempel As Long = 0

    Public MustOverride Sub updateBasis(ByVal nr As Double, ByVal info As String, ByRef abbruch As Boolean)
    Public MustOverride Sub updateCount()
    Public MustOverride Sub ende()
    Public MustOverride Sub reset()

    Sub setCount(anzahl As Double)
        Try
            actAnzahl = anzahl
            updateCount()
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Public MustOverride Property actOffset As Double

    Public Function update(ByVal nr As Double, Optional ByVal info As String = "", Optional ByVal zeit As Integer = 0) As Boolean
        Dim flagErg As Boolean = True
        Try
            If actAbbruch Then
                flagErg = False
                Exit Try
            End If
            If zeit > 0 Then
                ' zeit is in milliseconds, at 10,000 ticks each. With zeit = 200, calls within
                ' 2,000,000 ticks of the last forwarded one are skipped and return True.
                ' zeitstempel starts at 0, so the first call passes.
                If Now.Ticks - zeitstempel < zeit * 10000 Then Exit Try
            End If
            updateBasis(nr, info, actAbbruch)
            If zeit > 0 Then zeitstempel = Now.Ticks
            If actAbbruch Then
                flagErg = False
                Exit Try
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try
        Return flagErg
    End Function
End Class

Public Module ModulFortschritt

    Public Sub stopFortschritt(ByRef fortschritt As ClassFortschritt)
        Try
            If fortschritt Is Nothing Then Exit Sub
            fortschritt.ende()
            ' Because the parameter is ByRef, this clears the caller's variable, so a second call
            ' does nothing.
            fortschritt = Nothing
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

End Module
