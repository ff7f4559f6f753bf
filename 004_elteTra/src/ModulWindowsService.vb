Imports System.ServiceProcess
Imports System.Windows

Public Module ModulWindowsService
    Public Function getService(rechnerName As String, serviceName As String, ByRef service As ServiceController) As Boolean
        Dim erg As Boolean = False

        Try
            service = Nothing
            Dim serv As ServiceController = New ServiceController(serviceName, rechnerName)
            If isServiceInstalled(serv) Then
                service = serv
            Else
                serv.Dispose()
            End If

            ' True with service Nothing means not installed; False follows only an exception, and
            ' then the install state is unknown.
            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Private Function isServiceInstalled(service As ServiceController) As Boolean
        Dim erg As Boolean = False

        Try
            ' Creating a ServiceController contacts nothing; reading DisplayName is the first real
            ' access; only a missing service counts as not installed, other errors are passed on.
            Dim serviceName As String = service.DisplayName
            erg = True
        Catch ex As InvalidOperationException When TypeOf ex.InnerException Is ComponentModel.Win32Exception AndAlso CType(ex.InnerException, ComponentModel.Win32Exception).NativeErrorCode = 1060

        End Try

        Return erg
    End Function

    Public Sub serviceBeenden(service As ServiceController)
        Dim timeOut As New TimeSpan(0, 5, 0)

        Try
            If service Is Nothing Then Exit Sub
            'Wenn der Dienst nicht gestartet ist, abbrechen
            If service.Status <> ServiceControllerStatus.Running Then
                Exit Sub
            End If

            service.Stop()
            ' WaitForStatus throws after five minutes; the error is shown here and not passed on,
            ' so stopService still returns True.
            service.WaitForStatus(ServiceControllerStatus.Stopped, timeOut)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    Public Sub serviceStarten(service As ServiceController)
        Dim timeOut As New TimeSpan(0, 5, 0)

        Try
            If service Is Nothing Then Exit Sub
            'Wenn der Dienst bereits gestartet ist, abbrechen
            If service.Status = ServiceControllerStatus.Running Then
                Exit Sub
            End If

            ' Any status other than Running, including pending or paused states, leads to Start.
            service.Start()
            service.WaitForStatus(ServiceControllerStatus.Running, timeOut)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Hält den Server-Dienst an und gibt den erstellten Dienste über die Variable service zurück.
    ''' Gibt True zurück, wenn alles ok war und besteht weiterfahren erlaubt ist.
    ''' </summary>
    ''' <param name="serviceName"></param>
    ''' <param name="programmOrdner"></param>
    ''' <param name="service"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function stopService(serviceName As String, programmOrdner As String, ByRef service As ServiceController) As Boolean
        Dim erg As Boolean = False

        Try

            Dim rechnerName As String = ModulSystem.getRechnerNameFromPfad(programmOrdner)
            If getService(rechnerName, serviceName, service) = False Then
                ' Answering No returns False with service Nothing; Yes goes on as if the service
                ' were not installed.
                If ModulMeldung.aBMsgBoxX("Es konnte nicht festgestellt werden, ob der veldeZa-Dienst auf dem Rechner '{Info1}' installiert ist!" & vbNewLine & "Sollte der Dienst installiert sein, führen Sie das Modul unter einem anderen Windows-Benutzer oder direkt am Rechner '{Info1}' aus." & vbNewLine & "Wollen Sie dennoch fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", rechnerName, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Try
            End If

            'Service beenden, wenn installiert
            If service IsNot Nothing Then
                'Server-Service beenden, falls er gestartet ist
                If service.Status = ServiceControllerStatus.Running Then
                    ' Only a service this call finds running is handed back; any other status sets
                    ' service to Nothing, so Nothing tells the caller there is nothing to start
                    ' again.
                    serviceBeenden(service)
                Else
                    'Dienst anhalten, nicht notwendig
                    service = Nothing
                End If
            End If

            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

End Module
