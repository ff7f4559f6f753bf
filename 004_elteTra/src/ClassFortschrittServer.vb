' Relays the progress of server-side work to the session's client callback channel and turns a
' False reply from the client into a cancel request. The count, end and reset hooks do nothing,
' and the offset always reads 0.
Partial Public Class ClassFortschrittServer
    Inherits ClassFortschritt

    Private actSitzung As ClassSitzung

    Public Sub New(sitzung As ClassSitzung)
        actSitzung = sitzung
    End Sub

    Public Overrides Sub updateBasis(nr As Double, info As String, ByRef abbruch As Boolean)
        Try
            abbruch = False
            If Not actSitzung.actCallbacks Is Nothing Then 'Versuchen bei vorlaufenden Callbacks zu erkennen, dass die Verbindung weg is (keine Callback exceptions möglich)
                ' actAnzahl is sent with each report. Without a callback channel, abbruch keeps
                ' False and the work runs on.
                abbruch = Not actSitzung.actCallbacks.fortschritt(nr, actAnzahl, info)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Overrides Sub updateCount()

    End Sub

    Public Overrides Sub ende()


    End Sub

    Public Overrides Sub reset()

    End Sub

    Public Overrides Property actOffset() As Double
        Get
            actOffset = 0
        End Get
        Set(value As Double)

        End Set
    End Property
End Class
