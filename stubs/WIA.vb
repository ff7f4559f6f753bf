' Stand-in for the COM library WIA (Windows Image Acquisition 2.0, wiaaut.dll): scanner dialogs and
' devices. WIA and COM don't run here: the device manager lists no devices and the dialogs fail.
Namespace WIA

    Public Enum WiaDeviceType
        UnspecifiedDeviceType = 0
        ScannerDeviceType = 1
        CameraDeviceType = 2
        VideoDeviceType = 3
    End Enum

    Public Enum WiaImageIntent
        UnspecifiedIntent = 0
        ColorIntent = 1
        GrayscaleIntent = 2
        TextIntent = 4
    End Enum

    Public Enum WiaImageBias
        MinimizeSize = 65536
        MaximizeQuality = 131072
    End Enum

    Public Class DeviceInfos
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Class DeviceManager
        Public ReadOnly Property DeviceInfos As New DeviceInfos
    End Class

    Public Class Device
        Public ReadOnly Property DeviceID As String = ""
    End Class

    Public Class ImageFile
        Public Sub SaveFile(Filename As String)
            ' In this stub SaveFile always throws, whereas WIA's ImageFile.SaveFile writes the
            ' acquired image to the given file.
            Throw New NotSupportedException("WIA (COM) is not available on this machine.")
        End Sub
    End Class

    Public Class CommonDialog
        Public Function ShowSelectDevice(Optional DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType, Optional AlwaysSelectDevice As Boolean = False, Optional CancelError As Boolean = False) As Device
            Throw New NotSupportedException("WIA (COM) is not available on this machine.")
        End Function

        Public Function ShowAcquireImage(Optional DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType, Optional Intent As WiaImageIntent = WiaImageIntent.UnspecifiedIntent, Optional Bias As WiaImageBias = WiaImageBias.MaximizeQuality, Optional FormatID As String = "", Optional AlwaysSelectDevice As Boolean = False, Optional UseCommonUI As Boolean = True, Optional CancelError As Boolean = False) As ImageFile
            Throw New NotSupportedException("WIA (COM) is not available on this machine.")
        End Function
    End Class

End Namespace
