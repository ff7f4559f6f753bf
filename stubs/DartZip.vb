' Stand-in for Dart.PowerTCP.Zip (the commercial zip component of Dart Communications): Archive, ArchiveItem,
' Overwrite and Encryption with the members that elteTra's ClassZIP and ModulZip call. The zipping and
' unzipping (with ZipCrypto password, Dart's "Standard" encryption) is handed on to DotNetZip (Ionic.Zip).
Namespace Dart.PowerTCP.Zip

    Public Enum Overwrite
        Always
        No
    End Enum

    Public Enum Encryption
        None
        Standard
    End Enum

    Public Class Archive
        Implements IDisposable

        Private actZipDatei As Ionic.Zip.ZipFile

        Public Property TempFileDirectory As String = ""
        Public Property Delimiter As String = ""
        Public Property PreservePath As Boolean
        Public Property IncludeSubs As Boolean
        Public Property DefaultEncryption As Encryption = Encryption.None
        Public Property Password As String = ""
        Public Property Overwrite As Overwrite = Overwrite.Always
        Public ReadOnly Property Items As New List(Of ArchiveItem)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ' Liest die Einträge einer vorhandenen ZIP-Datei
        Public Sub Open(datei As String)
            Clear()
            Dispose()
            actZipDatei = Ionic.Zip.ZipFile.Read(datei)
            For Each eintrag In actZipDatei.Entries.Where(Function(e) Not e.IsDirectory)
                Add(New ArchiveItem(eintrag))
            Next
        End Sub

        Public Sub Add(item As ArchiveItem)
            item.actArchiv = Me
            Items.Add(item)
        End Sub

        ' Muster wie "C:\Ordner\*.*"; mit IncludeSubs samt Unterordnern (deren Pfad bleibt als Path erhalten)
        Public Sub Add(muster As String)
            Dim ordner As String = Path.GetDirectoryName(muster)
            For Each datei In Directory.GetFiles(ordner, Path.GetFileName(muster), If(IncludeSubs, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                Add(New ArchiveItem(datei) With {.Path = Path.GetDirectoryName(datei).Substring(ordner.Length).Trim("\"c, "/"c)})
            Next
        End Sub

        ' Schreibt alle Einträge in eine neue ZIP-Datei, mit DefaultEncryption Standard unter Password
        Public Sub Zip(zielDatei As String)
            Using ziel As New Ionic.Zip.ZipFile
                If TempFileDirectory <> "" Then ziel.TempFileFolder = TempFileDirectory
                If DefaultEncryption = Encryption.Standard Then
                    ziel.Password = Password
                    ziel.Encryption = Ionic.Zip.EncryptionAlgorithm.PkzipWeak
                End If
                For Each item In Items
                    ziel.AddEntry(If(PreservePath AndAlso item.Path <> "", item.Path.Replace("\"c, "/"c) & "/", "") & item.Name, item.getInhalt())
                Next
                ziel.Save(zielDatei)
            End Using
        End Sub

        Public Sub Unzip(zielOrdner As String)
            For Each item In Items
                item.Unzip(zielOrdner, PreservePath, Overwrite)
            Next
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If actZipDatei IsNot Nothing Then actZipDatei.Dispose()
            actZipDatei = Nothing
        End Sub
    End Class

    Public Class ArchiveItem
        Friend actArchiv As Archive
        Private actEintrag As Ionic.Zip.ZipEntry
        Private actDatei As String
        Private actStream As Stream

        Public Property Name As String = ""
        Public Property Path As String = ""

        Public Sub New(datei As String)
            actDatei = datei
            Name = IO.Path.GetFileName(datei)
        End Sub

        Public Sub New(stream As Stream)
            actStream = stream
        End Sub

        Friend Sub New(eintrag As Ionic.Zip.ZipEntry)
            actEintrag = eintrag
            Name = IO.Path.GetFileName(eintrag.FileName)
            Path = IO.Path.GetDirectoryName(eintrag.FileName)
        End Sub

        ' Entpackt den Eintrag in den Stream (mit dem Kennwort des Archivs)
        Public Sub Unzip(ziel As Stream)
            If actEintrag Is Nothing Then
                Dim inhalt = getInhalt()
                ziel.Write(inhalt, 0, inhalt.Length)
            ElseIf actArchiv.Password <> "" Then
                actEintrag.ExtractWithPassword(ziel, actArchiv.Password)
            Else
                actEintrag.Extract(ziel)
            End If
        End Sub

        ' Entpackt den Eintrag unter seinem (ggf. geänderten) Namen in den Ordner
        Public Sub Unzip(zielOrdner As String, pfadErhalten As Boolean, überschreiben As Overwrite)
            Dim datei As String = IO.Path.Combine(zielOrdner, If(pfadErhalten, Path, ""), Name)
            If überschreiben = Overwrite.No AndAlso File.Exists(datei) Then Exit Sub
            Directory.CreateDirectory(IO.Path.GetDirectoryName(datei))
            Using ziel As New FileStream(datei, FileMode.Create)
                Unzip(ziel)
            End Using
        End Sub

        Friend Function getInhalt() As Byte()
            If actEintrag IsNot Nothing Then
                Using ms As New MemoryStream
                    Unzip(ms)
                    Return ms.ToArray()
                End Using
            ElseIf TypeOf actStream Is MemoryStream Then
                Return DirectCast(actStream, MemoryStream).ToArray()
            ElseIf actStream IsNot Nothing Then
                Using ms As New MemoryStream
                    actStream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End If
            Return File.ReadAllBytes(actDatei)
        End Function
    End Class
End Namespace
