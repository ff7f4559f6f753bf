Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO
Imports System.ServiceModel
Imports elteTra

''' <summary>
''' Defines the WCF message contracts for copying a file, and the helpers that read, write and
''' upload one. RemoteCopyFile carries the file's metadata in message headers and its content as a
''' streamed body. getRemoteFileInfo opens a local file into such a message, and the caller then
''' owns the open stream. saveRemoteFileInfo drains such a stream to disk in fixed-size chunks and
''' then applies the date and read-only flag. uploadFileSync skips the upload when the server copy
''' is not older, and otherwise hands the work to ClassUploadSync. All three report exceptions
''' through ModulMeldung.showError instead of throwing them.
''' </summary>
<MessageContract()> _
Public Class DownloadRequest
    <MessageBodyMember()> _
    Public actIDSitzung As String
    <MessageBodyMember()> _
    Public actVonServer As String
    <MessageBodyMember()> _
    Public actNachLokal As String

End Class

''' <summary>
''' The metadata sits in headers because WCF allows only a single Stream member in the body of a
''' streamed message.
''' </summary>
<MessageContract()> _
Public Class RemoteCopyFile
    Implements IDisposable

    <MessageHeader(MustUnderstand:=True)> _
    Public actIDSitzung As String

    <MessageHeader(MustUnderstand:=True)> _
    Public actNachDatei As String

    <MessageHeader(MustUnderstand:=True)> _
    Public actÄnderungsDatum As Date

    <MessageHeader(MustUnderstand:=True)> _
    Public actSchreibschutz As Boolean

    <MessageHeader(MustUnderstand:=True)> _
    Public actVonDatei As String

    <MessageHeader(MustUnderstand:=True)> _
    Public actLength As Long

    <MessageBodyMember(Order:=1)> _
    Public actFileByteStream As Stream

    ''' <summary>
    ''' Clearing the field after closing makes a second Dispose call do nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not actFileByteStream Is Nothing Then
            actFileByteStream.Close()
            actFileByteStream = Nothing
        End If
    End Sub
End Class

Public Module ModulUpDownload

    ''' <summary>
    ''' Buffer size in bytes for each read and write in saveRemoteFileInfo.
    ''' </summary>
    Public Const chunkSize As Integer = 2048

    ''' <summary>
    ''' Always returns an object, even when opening fails; then the stream is an empty MemoryStream
    ''' and actNachDatei is "".
    ''' </summary>
    Public Function getRemoteFileInfo(ByVal vonDatei As String, ByVal nachDatei As String) As RemoteCopyFile
        Dim fileInfo As New RemoteCopyFile

        Try
            ' Set first so the stream is never Nothing if getFileInfo or the open fails below.
            fileInfo.actFileByteStream = New MemoryStream()
            fileInfo.actNachDatei = ""   'kann noch nicht übertragen werden, weil beim Deserialisieren die Stream im Speicher erzeugt würden und auch gleich wieder verschwinden

            Dim stream As FileStream
            Dim fileInfoL As ClassFileInfo
            fileInfoL = ModulDatei.getFileInfo(vonDatei)
            Dim len As Long
            len = fileInfoL.actLänge

            Dim pfad As String
            pfad = vonDatei
            stream = New FileStream(pfad, FileMode.Open, FileAccess.Read)

            fileInfo.actVonDatei = vonDatei
            fileInfo.actNachDatei = nachDatei
            fileInfo.actLength = len
            fileInfo.actFileByteStream = stream
            fileInfo.actÄnderungsDatum = fileInfoL.actÄnderungsDatum
            fileInfo.actSchreibschutz = fileInfoL.actSchreibschutz
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return fileInfo
    End Function

    Public Function saveRemoteFileInfo(ByVal copyFileInfo As RemoteCopyFile, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim outStream As FileStream = Nothing
        Dim buffer As Byte() = New Byte(chunkSize - 1) {}
        Dim ok, b As Boolean

        saveRemoteFileInfo = False
        Try
            ok = False
            Dim pfad As String
            pfad = copyFileInfo.actNachDatei

            ModulVerzeichnis.createOrdner(ModulDatei.cutName(pfad, "\"), True)

            ' The attributes are reset because a read-only file would make Delete fail, and the
            ' file must be gone for CreateNew to succeed.
            If File.Exists(pfad) Then
                File.SetAttributes(pfad, FileAttributes.Normal)
                File.Delete(pfad)
            End If

            ' CInt throws OverflowException for files larger than Integer.MaxValue bytes; the
            ' Catch below handles it.
            If fortschritt IsNot Nothing Then fortschritt.setCount(CInt(copyFileInfo.actLength))
            outStream = New FileStream(pfad, FileMode.CreateNew, FileAccess.Write)
            Dim bytesRead As Integer
            Do
                bytesRead = copyFileInfo.actFileByteStream.Read(buffer, 0, chunkSize)
                If bytesRead = 0 Then Exit Do
                outStream.Write(buffer, 0, bytesRead)
                b = True
                ' If update returns False, the copy stops and leaves a partial file, which the
                ' length check then rejects.
                If fortschritt IsNot Nothing Then b = fortschritt.update(CInt(outStream.Position), "", 0)
            Loop While b = True
            ' For example, a 5000-byte file is read as 2048, 2048 and 904 bytes, then 0; the
            ' position is 5000, equal to actLength, so ok is True.
            ok = outStream.Position = copyFileInfo.actLength
            copyFileInfo.actFileByteStream.Dispose()
            outStream.Close()
            outStream.Dispose()

            ' The date and read-only flag are set only after the stream is closed, and only on a
            ' complete copy.
            If ok Then
                Dim f As FileInfo = New FileInfo(pfad)
                f.LastWriteTime = copyFileInfo.actÄnderungsDatum
                f.IsReadOnly = copyFileInfo.actSchreibschutz
            End If
        Catch ex As Exception
            ' Releases both streams on failure; ok stays False.
            If outStream IsNot Nothing Then outStream.Dispose()
            If copyFileInfo IsNot Nothing Then copyFileInfo.Dispose()
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' Returns True when the upload succeeds or is skipped; returns False for an empty source,
    ''' missing local info, a failed upload or an exception.
    ''' </summary>
    Public Function uploadFileSync(ByVal serverInterface As IServerInterfaceWebEx, ByVal IDSitzung As String, ByVal vonLokal As String, ByVal nachServer As String, Optional ByVal fortschritt As ClassFortschritt = Nothing, Optional ByVal nurFallsNeuer As Boolean = True) As Boolean
        uploadFileSync = False

        Try
            If vonLokal = "" Then Exit Function

            If nurFallsNeuer AndAlso serverInterface.existDatei(IDSitzung, nachServer) Then 'oder auf dem Server neuer
                Dim f As ClassFileInfo = ModulDatei.getFileInfo(vonLokal)
                If f Is Nothing Then Exit Function
                ' If the server copy is dated 10:00 and the local one 09:00, nothing is uploaded
                ' and the result is still True.
                If CDate(serverInterface.getFileInfo(IDSitzung, nachServer).getValue("actAenderungsDatum", True)) >= f.actÄnderungsDatum Then
                    'if servertimespan is egal or newer
                    uploadFileSync = True
                    Exit Function
                End If
            End If
            If Not New ClassUploadSync().uploadFileSync(serverInterface, IDSitzung, vonLokal, nachServer, fortschritt) Then Exit Function
            uploadFileSync = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

End Module
