' Stand-in for Traysoft AddTapi.NET, the TAPI telephony library (a phone line device driven through
' Windows TAPI). No TAPI device is had here: the library starts with no lines, and opening or dialling
' a line throws NotSupportedException. Holds only the members that dalteVio and velreLio call.
Namespace Traysoft.AddTapi

    <Flags>
    Public Enum TapiMediaMode
        Unknown = &H2
        Data = &H10
    End Enum

    ''' <summary>The media modes a line offers (TAPI LINEMEDIAMODE flags).</summary>
    <Flags>
    Public Enum MediaModes
        InteractiveVoice = &H4
    End Enum

    Public Enum TapiCallState
        Idle
        Offering
        Busy
        Connected
        OnHold
        Queued
        NotConnected
    End Enum

    Public Enum TapiCallDirection
        Unknown
        Inbound
        Outbound
    End Enum

    Public Class TapiCall
        Public ReadOnly Property State As TapiCallState
        Public ReadOnly Property Direction As TapiCallDirection
        Public ReadOnly Property CallerID As String = ""
        Public ReadOnly Property CalledID As String = ""
        Public ReadOnly Property ConnectedID As String = ""
    End Class

    Public Class TapiEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Call] As TapiCall
    End Class

    Public Class TapiCallInfoEventArgs
        Inherits TapiEventArgs
    End Class

    Public Class TapiAddress
        Public ReadOnly Property Address As String = ""
    End Class

    Public Class TapiLine
        Public ReadOnly Property Name As String = ""
        Public ReadOnly Property PermanentID As Integer
        Public ReadOnly Property AvailableMediaModes As MediaModes
        Public ReadOnly Property Addresses As New List(Of TapiAddress)
        Public ReadOnly Property IsOpen As Boolean
        Public Property RingsToAnswer As Integer
        Public Property WaitForCallerID As Boolean

        Public Sub Open(monitorCallerID As Boolean, callback As Object, Optional mediaMode As TapiMediaMode = TapiMediaMode.Unknown)
            Throw New NotSupportedException("TAPI (Traysoft AddTapi) is not available on this machine.")
        End Sub

        Public Sub Close()
        End Sub

        Public Function Dial(number As String, waitUntilConnected As Boolean, Optional mediaMode As TapiMediaMode = TapiMediaMode.Unknown, Optional address As TapiAddress = Nothing) As TapiCall
            Throw New NotSupportedException("TAPI (Traysoft AddTapi) is not available on this machine.")
        End Function
    End Class

    Public NotInheritable Class TapiApp
        Private Sub New()
        End Sub

        Public Shared Property SerialNumber As String = ""
        Public Shared ReadOnly Property Lines As New List(Of TapiLine)

        Public Shared Event IncomingCall As EventHandler(Of TapiEventArgs)
        Public Shared Event OutgoingCall As EventHandler(Of TapiEventArgs)
        Public Shared Event CallConnected As EventHandler(Of TapiEventArgs)
        Public Shared Event CallDisconnected As EventHandler(Of TapiEventArgs)
        Public Shared Event CallInfo As EventHandler(Of TapiCallInfoEventArgs)

        ' No TAPI service here: Lines stays empty.
        Public Shared Sub Initialize(applicationName As String)
        End Sub

        Public Shared Sub Shutdown()
        End Sub
    End Class

End Namespace
