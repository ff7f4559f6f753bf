' Uploads a local file to the server through uploadFileEx and reports the progress.
' ClassUploadSync wraps the file stream of a RemoteCopyFile in ClassStreamWithProgress. Each Read
' on that wrapper raises ProgressChanged with the running byte count, and the handler forwards it
' to the ClassFortschritt, whose total was set to the file length. The wrapper is read-only, and
' Write and SetLength throw.
Option Strict Off
Option Explicit On

Imports System.IO
Imports elteTra.ModulDatentypen

Public Class ClassUploadSync

    ''' <summary>
    ''' Progress target used by the event handler; replaced on each upload.
    ''' </summary>
    Private actFortschritt As elteTra.ClassFortschritt

    ''' <summary>
    ''' Declared WithEvents so the Handles clause below attaches to whichever instance is assigned
    ''' here.
    ''' </summary>
    Private WithEvents actUploadStreamWithProgress As ClassStreamWithProgress

    '13.05.2015
    Public Function uploadFileSync(serverInterface As IServerInterfaceWebEx, IDSitzung As String, vonLokal As String, nachServer As String, fortschritt As elteTra.ClassFortschritt) As Boolean
        Dim funcAnswer As Boolean = False

        Try
            actFortschritt = fortschritt

            Dim fi As dalteVio.RemoteCopyFile = ModulUpDownload.getRemoteFileInfo(vonLokal, nachServer)
            fi.actIDSitzung = IDSitzung

            ' The original file stream in fi is replaced by the wrapper, so the server call reads
            ' through it and triggers progress events.
            actUploadStreamWithProgress = New ClassStreamWithProgress(fi.actFileByteStream)
            fi.actFileByteStream = actUploadStreamWithProgress

            ' The progress total is the file length in bytes.
            If Not (fortschritt Is Nothing) Then fortschritt.setCount(fi.actLength)

            ' Returns True only when uploadFileEx completes without an exception.
            serverInterface.uploadFileEx(fi)
            funcAnswer = True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        Finally
            ' Closing the wrapper also closes the underlying file stream, on success and on
            ' failure alike.
            If Not (actUploadStreamWithProgress Is Nothing) Then
                actUploadStreamWithProgress.Close()
                actUploadStreamWithProgress.Dispose()
            End If
        End Try

        Return funcAnswer
    End Function

    Private Sub actUploadStreamWithProgress_ProgressChanged(ByVal sender As Object, ByVal e As ClassStreamWithProgress.ProgressChangedEventArgs) Handles actUploadStreamWithProgress.ProgressChanged

        Try
            ' Passes the absolute number of bytes read so far, not the increment since the last
            ' event.
            If Not (actFortschritt Is Nothing) Then actFortschritt.update(e.actBytesRead)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub
End Class

Class ClassStreamWithProgress
    Inherits Stream

    Public Event ProgressChanged As EventHandler(Of ProgressChangedEventArgs)

    ''' <summary>
    ''' actLength is captured once at construction and stays 0 when no stream was given.
    ''' </summary>
    Private ReadOnly actFileStream As FileStream
    Private ReadOnly actLength As Long
    Private actBytesRead As Long

    Public Sub New(ByVal fs As FileStream)

        Try
            actFileStream = fs
            If Not (fs Is Nothing) Then actLength = fs.Length
            actBytesRead = 0

            RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(actBytesRead, actLength))

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function GetProgress() As Double

        Dim funcAnswer As Double = 0

        Try
            ' Fraction already read, for example 512 of 2048 bytes gives 0.25.
            funcAnswer = actBytesRead / actFileStream.Length
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return actFileStream.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return actFileStream.CanSeek
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return actFileStream.CanWrite
        End Get
    End Property

    Public Overrides Sub Flush()

        Try
            actFileStream.Flush()
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Overrides ReadOnly Property Length As Long
        Get
            Return actLength
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            ' Reports the running count of bytes read through this wrapper.
            Return actBytesRead
        End Get
        Set(value As Long)
            Seek(value, SeekOrigin.Begin)
        End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer

        Dim funcAnswer As Integer = 0

        Try
            ' The underlying Read may return fewer bytes than requested, and 0 at end of file, in
            ' which case the counter does not change.
            Dim bytesNowRead As Integer = actFileStream.Read(buffer, offset, count)

            actBytesRead += bytesNowRead

            RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(actBytesRead, actLength))

            funcAnswer = bytesNowRead
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
            ' Rethrown so the reader sees the failure instead of a 0 return, which it would take
            ' for the end of the stream.
            Throw
        End Try

        Return funcAnswer
    End Function

    Public Class ProgressChangedEventArgs
        Inherits System.EventArgs

        Public actBytesRead As Long

        Public actLength As Long
        Public Sub New(ByVal BytesRead As Long, ByVal Length As Long)
            actBytesRead = BytesRead

            actLength = Length
        End Sub
    End Class

    ''' <summary>
    ''' The base Close runs first, then the wrapped file stream is closed.
    ''' </summary>
    Public Overrides Sub Close()

        Try
            MyBase.Close()

            If Not (actFileStream Is Nothing) Then actFileStream.Close()
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Overrides Function Seek(offset As Long, origin As IO.SeekOrigin) As Long

        Dim funcAnswer As Long = 0

        Try
            ' On a stream that cannot seek, nothing moves and 0 is returned.
            If CanSeek Then
                funcAnswer = actFileStream.Seek(offset, origin)
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function

    ''' <summary>
    ''' The wrapper only supports reading, so any attempt to change the length or write throws.
    ''' </summary>
    Public Overrides Sub SetLength(value As Long)
        Throw New Exception("The method or operation is not implemented.")
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New Exception("The method or operation is not implemented.")
    End Sub
End Class
