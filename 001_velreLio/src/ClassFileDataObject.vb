''' <summary>
''' Liest virtuelle Dateien aus einem Drag&amp;Drop-Datenobjekt (z.B. Anhänge oder Mails aus Outlook):
''' "FileGroupDescriptor"/"FileGroupDescriptorW" liefern die Dateinamen als String(),
''' "FileContents" die Inhalte aller Dateien als MemoryStream() (über das COM-IDataObject mit lindex).
''' Alle anderen Formate werden an das Datenobjekt durchgereicht.
''' </summary>
Public Class ClassFileDataObject

    ''' <summary>
    ''' These values fill FORMATETC.dwAspect and .tymed and are compared with the tymed that the
    ''' source returns in STGMEDIUM. The three TYMED values are separate bits, so getInhalt can OR
    ''' them into a single request.
    ''' </summary>
    Private Const DVASPECT_CONTENT As Integer = 1
    Private Const TYMED_HGLOBAL As Integer = 1
    Private Const TYMED_ISTREAM As Integer = 4
    Private Const TYMED_ISTORAGE As Integer = 8
    ''' <summary>
    ''' Passed unchanged as grfMode to StgCreateDocfileOnILockBytes when a storage is copied into
    ''' memory.
    ''' </summary>
    Private Const STGM_READWRITE_CREATE_SHARE_EXCLUSIVE As Integer = &H1012

    ''' <summary>
    ''' The wrapped drag-and-drop object; every format except the three that GetData handles itself
    ''' is read from it directly.
    ''' </summary>
    Private actData As IDataObject

    Public Sub New(ByVal data As IDataObject)
        actData = data
    End Sub

    ''' <summary>
    ''' The result type depends on the format: String() for the two descriptor formats,
    ''' MemoryStream() for FileContents, and whatever the wrapped object returns for anything else,
    ''' so callers must cast by format.
    ''' </summary>
    Public Function GetData(ByVal format As String) As Object
        Select Case format
            Case "FileGroupDescriptorW"
                Return getDateinamen(True)
            Case "FileGroupDescriptor"
                Return getDateinamen(False)
            Case "FileContents"
                Return getInhalte()
            Case Else
                Return actData.GetData(format)
        End Select
    End Function

    ''' <summary>
    ''' FILEGROUPDESCRIPTOR: Anzahl (UINT), dann je Datei ein FILEDESCRIPTOR mit 72 Byte Kopf und dem Namen
    ''' (260 Zeichen, ANSI oder Unicode).
    ''' </summary>
    Private Function getDateinamen(ByVal unicode As Boolean) As String()
        ' TryCast yields Nothing when the format is absent or not a MemoryStream, and the method
        ' then returns an empty array instead of throwing.
        Dim strom As System.IO.MemoryStream = TryCast(actData.GetData(If(unicode, "FileGroupDescriptorW", "FileGroupDescriptor")), System.IO.MemoryStream)
        If strom Is Nothing Then Return New String() {}
        Dim daten As Byte() = strom.ToArray()
        ' The first four bytes hold the file count; a count of 0 makes namen an empty array and
        ' skips the loop.
        Dim anzahl As Integer = BitConverter.ToInt32(daten, 0)
        ' The name field holds 260 characters: 520 bytes in UTF-16, 260 bytes in the ANSI code
        ' page.
        Dim namenLänge As Integer = If(unicode, 520, 260)
        Dim namen(anzahl - 1) As String
        For i As Integer = 0 To anzahl - 1
            ' Each record is 72 header bytes plus the name field, and the records follow the
            ' 4-byte count. For the Unicode form, file 1's name starts at 4 + 1 * (72 + 520) + 72
            ' = 668; for the ANSI form, file 0's name starts at 76.
            Dim start As Integer = 4 + i * (72 + namenLänge) + 72
            Dim name As String
            If unicode Then
                name = System.Text.Encoding.Unicode.GetString(daten, start, namenLänge)
            Else
                name = System.Text.Encoding.Default.GetString(daten, start, namenLänge)
            End If
            ' The fixed-size field is padded with NUL characters, so only the text before the
            ' first NUL is kept.
            namen(i) = name.Split(ChrW(0))(0)
        Next
        Return namen
    End Function

    Private Function getInhalte() As System.IO.MemoryStream()
        ' The count comes from the descriptor, using the Unicode form when it is present, so there
        ' is one stream per descriptor entry.
        Dim anzahl As Integer = getDateinamen(actData.GetDataPresent("FileGroupDescriptorW")).Length
        Dim comData = TryCast(actData, System.Runtime.InteropServices.ComTypes.IDataObject)
        ' In this branch the array always has exactly one element, and that element is Nothing if
        ' FileContents is missing or is not a MemoryStream.
        If comData Is Nothing Then
            ' Ohne COM-Datenobjekt ist nur der Inhalt der ersten Datei erreichbar
            Return New System.IO.MemoryStream() {TryCast(actData.GetData("FileContents"), System.IO.MemoryStream)}
        End If
        Dim inhalte(anzahl - 1) As System.IO.MemoryStream
        For i As Integer = 0 To anzahl - 1
            ' lindex i asks the source for the i-th file, in the same order as the descriptor
            ' names.
            inhalte(i) = getInhalt(comData, i)
        Next
        Return inhalte
    End Function

    Private Function getInhalt(ByVal comData As System.Runtime.InteropServices.ComTypes.IDataObject, ByVal index As Integer) As System.IO.MemoryStream
        ' cfFormat is the registered clipboard ID of FileContents. tymed offers all three media;
        ' the source picks one, and the Select below dispatches on its choice.
        Dim format As New System.Runtime.InteropServices.ComTypes.FORMATETC With {
            .cfFormat = CShort(DataFormats.GetDataFormat("FileContents").Id),
            .dwAspect = DVASPECT_CONTENT,
            .lindex = index,
            .ptd = IntPtr.Zero,
            .tymed = TYMED_ISTREAM Or TYMED_ISTORAGE Or TYMED_HGLOBAL}
        Dim medium As New System.Runtime.InteropServices.ComTypes.STGMEDIUM
        ' GetData runs before the Try, so if it throws there is nothing to release. Once it
        ' returns, the Finally frees the medium on every path, including the early Returns.
        comData.GetData(format, medium)
        Try
            Select Case medium.tymed
                Case TYMED_ISTREAM
                    Dim strom = DirectCast(System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(medium.unionmember), System.Runtime.InteropServices.ComTypes.IStream)
                    Dim info As System.Runtime.InteropServices.ComTypes.STATSTG
                    ' Stat supplies the stream length in cbSize; flag 1 omits the element name.
                    strom.Stat(info, 1)
                    ' The buffer covers the whole stream (e.g. cbSize 1024 gives indices 0 to
                    ' 1023), and the stream is read in one call.
                    Dim daten(CInt(info.cbSize) - 1) As Byte
                    strom.Read(daten, daten.Length, IntPtr.Zero)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(strom)
                    Return New System.IO.MemoryStream(daten)
                Case TYMED_ISTORAGE
                    ' Eine Outlook-Mail kommt als Storage: in eine Compound-Datei im Speicher kopieren (.msg)
                    Dim quelle = DirectCast(System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(medium.unionmember), IStorage)
                    Dim bytes As ILockBytes = Nothing
                    Dim ziel As IStorage = Nothing
                    ' With hGlobal zero and fDeleteOnRelease True, OLE allocates the memory itself
                    ' and frees it when bytes is released. The data must therefore be copied out
                    ' before the ReleaseComObject calls below. A failing HRESULT becomes an
                    ' exception.
                    System.Runtime.InteropServices.Marshal.ThrowExceptionForHR(CreateILockBytesOnHGlobal(IntPtr.Zero, True, bytes))
                    System.Runtime.InteropServices.Marshal.ThrowExceptionForHR(StgCreateDocfileOnILockBytes(bytes, STGM_READWRITE_CREATE_SHARE_EXCLUSIVE, 0, ziel))
                    ' Zero exclusions and a null exclusion array copy every element of the source
                    ' storage into the new docfile.
                    quelle.CopyTo(0, Nothing, IntPtr.Zero, ziel)
                    ' Flush and Commit run before the HGLOBAL is fetched, so the memory holds the
                    ' written compound file.
                    bytes.Flush()
                    ziel.Commit(0)
                    Dim hGlobal As IntPtr
                    System.Runtime.InteropServices.Marshal.ThrowExceptionForHR(GetHGlobalFromILockBytes(bytes, hGlobal))
                    ' hGlobalLesen copies the bytes into a managed array, so erg stays valid after
                    ' the lock bytes and their memory are released.
                    Dim erg = hGlobalLesen(hGlobal)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(ziel)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(bytes)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(quelle)
                    Return erg
                Case TYMED_HGLOBAL
                    ' The data is copied here, before the Finally hands the HGLOBAL to
                    ' ReleaseStgMedium.
                    Return hGlobalLesen(medium.unionmember)
                Case Else
                    ' Any other medium gives Nothing for this file, which leaves a Nothing entry
                    ' in the array built by getInhalte.
                    Return Nothing
            End Select
        Finally
            ReleaseStgMedium(medium)
        End Try
    End Function

    ''' <summary>
    ''' Locks the block to get a pointer and copies GlobalSize bytes. The unlock sits in the Finally
    ''' so the lock is undone even if the copy throws.
    ''' </summary>
    Private Function hGlobalLesen(ByVal hGlobal As IntPtr) As System.IO.MemoryStream
        Dim zeiger As IntPtr = GlobalLock(hGlobal)
        Try
            Dim daten(CInt(GlobalSize(hGlobal).ToInt64()) - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(zeiger, daten, 0, daten.Length)
            Return New System.IO.MemoryStream(daten)
        Finally
            GlobalUnlock(hGlobal)
        End Try
    End Function

    Private Declare Function GlobalLock Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Function GlobalUnlock Lib "kernel32.dll" (ByVal hMem As IntPtr) As Boolean
    Private Declare Function GlobalSize Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Sub ReleaseStgMedium Lib "ole32.dll" (ByRef pmedium As System.Runtime.InteropServices.ComTypes.STGMEDIUM)
    ''' <summary>
    ''' These three return HRESULTs, which the caller passes to ThrowExceptionForHR.
    ''' </summary>
    Private Declare Function CreateILockBytesOnHGlobal Lib "ole32.dll" (ByVal hGlobal As IntPtr, ByVal fDeleteOnRelease As Boolean, ByRef ppLkbyt As ILockBytes) As Integer
    Private Declare Function StgCreateDocfileOnILockBytes Lib "ole32.dll" (ByVal plkbyt As ILockBytes, ByVal grfMode As Integer, ByVal reserved As Integer, ByRef ppstgOpen As IStorage) As Integer
    Private Declare Function GetHGlobalFromILockBytes Lib "ole32.dll" (ByVal plkbyt As ILockBytes, ByRef phglobal As IntPtr) As Integer

    ' Nur die benutzten Methoden werden aufgerufen; die übrigen halten ihren Platz in der VTable.
    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("0000000B-0000-0000-C000-000000000046"),
     System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IStorage
        Sub CreateStream()
        Sub OpenStream()
        Sub CreateStorage()
        Sub OpenStorage()
        Sub CopyTo(ByVal ciidExclude As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal rgiidExclude As Guid(), ByVal snbExclude As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal pstgDest As IStorage)
        Sub MoveElementTo()
        Sub Commit(ByVal grfCommitFlags As Integer)
    End Interface

    <System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("0000000A-0000-0000-C000-000000000046"),
     System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ILockBytes
        Sub ReadAt()
        Sub WriteAt()
        Sub Flush()
    End Interface

End Class
