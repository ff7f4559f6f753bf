' Stand-in for Saraff.Twain (Saraff.Twain.dll), the .NET wrapper of the TWAIN scanner interface.
' No TWAIN data source manager and no scanner exist here: the manager opens with no sources, a source
' can be neither selected nor opened, and an acquisition fails with a TwainException.
Namespace Saraff.Twain

    Public Enum TwCC
        Success = 0
        Bummer = 1
        NoDS = 3
        SeqError = 11
    End Enum

    Public Enum TwLanguage
        English = 2
        German = 25
    End Enum

    Public Enum TwCountry
        Germany = 49
        USA = 1
    End Enum

    Public Class TwainException
        Inherits Exception

        Public Sub New(message As String, conditionCode As TwCC)
            MyBase.New(message)
            Me.ConditionCode = conditionCode
        End Sub

        Public ReadOnly Property ConditionCode As TwCC
    End Class

    Public Class Twain32
        Implements IDisposable

        Public Class EndXferEventArgs
            Inherits EventArgs

            Public Sub New(image As System.Drawing.Image)
                Me.Image = image
            End Sub

            Public ReadOnly Property Image As System.Drawing.Image
        End Class

        Public Event EndXfer As EventHandler(Of EndXferEventArgs)

        Public Property ShowUI As Boolean
        Public Property DisableAfterAcquire As Boolean
        Public Property Language As TwLanguage
        Public Property Country As TwCountry
        Public Property SourceIndex As Integer = -1

        Private dsmGeöffnet As Boolean

        Public Sub OpenDSM()
            dsmGeöffnet = True
        End Sub

        Public Sub CloseDSM()
            dsmGeöffnet = False
        End Sub

        ''' <summary>No TWAIN source is installed on this machine.</summary>
        Public ReadOnly Property SourcesCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ImageCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Function GetSourceProductName(index As Integer) As String
            Throw New ArgumentOutOfRangeException(NameOf(index), "No TWAIN source is available.")
        End Function

        Public Function SelectSource() As Boolean
            ' Once the manager is open, this returns False without showing a dialog, where
            ' Saraff.Twain shows the TWAIN source selection dialog.
            If Not dsmGeöffnet Then Throw New TwainException("The TWAIN data source manager is not open.", TwCC.SeqError)
            Return False
        End Function

        Public Function OpenDataSource() As Boolean
            ' Always False whatever SourceIndex holds, where Saraff.Twain opens the chosen source.
            Return False
        End Function

        Public Sub CloseDataSource()
        End Sub

        Public Sub Acquire()
            Throw New TwainException("No TWAIN data source is available on this machine.", TwCC.NoDS)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            dsmGeöffnet = False
        End Sub
    End Class

End Namespace
