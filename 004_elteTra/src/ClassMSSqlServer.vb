''' <summary>
''' Verbindung zum SQL-Server ohne Datenbank
''' </summary>
Public Class ClassMSSqlServer
    Inherits ClassMSSQLDatenbank

    ''' <summary>
    ''' Hands an empty string as database name to the base constructor. All other values are
    ''' forwarded unchanged, with SQL Server authentication as the default.
    ''' </summary>
    Public Sub New(ByVal timeout As Integer,
                   ByVal server As String,
                   ByVal benutzer As String,
                   ByVal kennwort As String,
                   Optional ByVal authentifizierung As ModulDbVerbindungen.typAuthentifizierung = ModulDbVerbindungen.typAuthentifizierung.sqlServer)

        MyBase.New(timeout, server, "", benutzer, kennwort, authentifizierung)

    End Sub

    ''' <summary>
    ''' prüft, ob clr am SQL-Server eingeschaltet ist
    ''' </summary>
    Public Function checkClrEnabled() As Boolean

        Dim wert As Object = Nothing

        checkClrEnabled = False

        Try

            ' Reads value_in_use, the value currently in effect rather than the configured one. If
            ' the lookup fails, the result stays False.
            If Not dLookupSel("sys.configurations", "value_in_use", "name='clr enabled'", wert, Nothing, "") Then Exit Function

            ' Only a value in use of exactly 1 counts as enabled.
            checkClrEnabled = (nzInt(wert) = 1)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' schaltet clr am SQL-Server ein
    ''' </summary>
    Public Sub enableClrEnabled(ByVal inklServerNeustart As Boolean,
                                Optional ByVal fortschritt As ClassFortschritt = Nothing)

        Try

            If fortschritt IsNot Nothing Then
                fortschritt.update(0, "clr am SQL-Server einschalten ...", 0)
            End If

            Dim txt As String = "sp_configure 'clr enabled', 1"

            execute(txt, True, "", True)

            ' sp_configure only stores the new value; RECONFIGURE puts it into effect, which is
            ' the value_in_use that checkClrEnabled reads.
            txt = "RECONFIGURE"

            execute(txt, True, "", True)

            If inklServerNeustart Then

                If fortschritt IsNot Nothing Then
                    fortschritt.update(0, "SQL-Server neu starten ...", 0)
                End If

                ' Closes this connection before the service is restarted. Errors anywhere here are
                ' only shown through showError, and the caller gets no result.
                close()

                ModulSqlServer.sqlServerNeuStarten(actServer)

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

End Class
