Option Compare Text

''' <summary>
''' Collects messages from the shared ModulMeldung.actMeldung object for one session and passes them
''' to that session's client.
''' </summary>
Public Class ClassMeldungsCatcher
    Private WithEvents actMeldungCatcher As ClassMeldungEx = Nothing
    Public actErrMsg As String 'Fehlermeldungen, die seit dem letzten Aufruf aufgetreten sind
    Public actInterfaceThread As Threading.Thread 'thread, der innerhalb der Session bei der Session-Initierung gestartet worden ist (aktivieren, damit Meldungen aufgefangen werden dürfen)
    Public actCallbacks As IServerInterfaceWebCallbacks 'speichert die Callbacks, die bei der Anmeldung benutzt werden sollen

    Public Sub New(callbacks As IServerInterfaceWebCallbacks)
        actMeldungCatcher = ModulMeldung.actMeldung
        ' Bound to the creating thread; ClassSitzung.initZugriff rebinds it on each call.
        actInterfaceThread = Threading.Thread.CurrentThread
        actCallbacks = callbacks
    End Sub

    ''' <summary>
    ''' Ends catching at the end of the session or call: the handler on the shared message object
    ''' is removed, actErrMsg keeps what was collected.
    ''' </summary>
    Public Sub close()
        actMeldungCatcher = Nothing
    End Sub

    Private Sub eventMeldung(info As String) Handles actMeldungCatcher.eventMeldung
        Try
            ' Messages that are shown in a box are not collected.
            If actMeldungCatcher.actShowBox Then Exit Sub
            ' The message object is shared by all sessions, so only messages raised on this
            ' session's thread are taken.
            If actInterfaceThread Is Threading.Thread.CurrentThread Then
                ' Collected messages are separated by a blank line.
                If actErrMsg <> "" Then
                    actErrMsg += vbCrLf + vbCrLf
                End If
                actErrMsg += info
                If Not actCallbacks Is Nothing Then
                    actCallbacks.callbackError(info)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
