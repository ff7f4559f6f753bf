''' <summary>
''' Wraps one opened server data folder and its licence for the ClassService that created it; close
''' removes it from that service's collection and releases the folder access, optionally only when
''' no session still uses it.
''' </summary>
Public Class ClassServiceDatenordner
    Event eventClose()
    Event eventCountSitzungenChanged()

    Public actService As ClassService
    Public actDatenordnerZugriff As ClassDatenordnerZugriffServer = Nothing
    Public actLizenzService As ClassLizenz

    Public Sub New(service As ClassService, datenordnerZugriff As ClassDatenordnerZugriffServer, lizenz As ClassLizenz)
        Try
            actService = service
            actDatenordnerZugriff = datenordnerZugriff
            actLizenzService = lizenz
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub

    Public Sub close(fallsNichtBenutzt As Boolean)
        Try
            If fallsNichtBenutzt Then
                ' With fallsNichtBenutzt True, the call does nothing while any session still
                ' refers to this instance.
                If actService.findSitzungDatenordner(Me) IsNot Nothing Then Exit Try
            End If

            ' Same lock as openDatenordnerZugriff, so removal cannot interleave with a lookup and
            ' add for the same path.
            SyncLock actService.actServicesDatenordner
                If actDatenordnerZugriff IsNot Nothing Then Call actService.actServicesDatenordner.Remove(actDatenordnerZugriff.actDatenOrdner)
            End SyncLock


            If actDatenordnerZugriff IsNot Nothing Then
                Call actDatenordnerZugriff.close()
                ' Clearing it makes a later close skip removal and closing, though eventClose is
                ' still raised each time.
                actDatenordnerZugriff = Nothing
            End If

            RaiseEvent eventClose()
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets other classes fire eventCountSitzungenChanged, since a VB event can only be raised
    ''' inside its declaring class.
    ''' </summary>
    Public Sub raiseCountSitzungenChanged()
        RaiseEvent eventCountSitzungenChanged()
    End Sub
End Class
