' Receives server callbacks over WCF. It shows server messages in a message box and passes
' progress to an optional client progress object. UseSynchronizationContext set to False lets WCF
' call these methods without marshalling them to the caller's synchronization context.
Option Explicit On
Imports elteTra
Imports System.ServiceModel

<ServiceBehavior(UseSynchronizationContext:=False)> _
Public Class ClassServerInterfaceWebCallbacks
    Implements IServerInterfaceWebCallbacks

    ''' <summary>
    ''' Set from outside before a long operation; while it is Nothing, progress calls just return
    ''' True.
    ''' </summary>
    Public actFortschrittClient As ClassFortschritt = Nothing

    Public Sub callbackError(meldung As String) Implements IServerInterfaceWebCallbacks.callbackError
        Try
            aBMsgBox("Server-Meldung:" & vbCrLf & vbCrLf & meldung, , , , , , False)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The total is reset only when it changes: with gesamt 200 and actAnzahl 100, setCount(200)
    ''' runs before update. The result of update goes back to the server, with True as the default.
    ''' </summary>
    Public Function fortschritt(nr As Double, gesamt As Double, info As String) As Boolean Implements IServerInterfaceWebCallbacks.fortschritt
        Dim erg As Boolean = True
        Try
            If actFortschrittClient Is Nothing Then Exit Try
            If Not actFortschrittClient.actAnzahl = gesamt Then
                actFortschrittClient.setCount(gesamt)
            End If
            erg = actFortschrittClient.update(nr, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
        Return erg
    End Function

End Class
