Option Compare Text
Option Strict Off

Imports System.Windows.Controls
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows
Imports System.Windows.Documents
Imports System.IO
Imports elteTra


Public Module ModulSonstiges3

    Function getObjektTyp(typ As System.Type) As dbFeldTyp
        Dim feldTyp As dbFeldTyp = DBFeldTyp.typUnbekannt

        Try

            Select Case typ.ToString

                Case "System.Boolean"
                    feldTyp = dbFeldTyp.typJaNein

                Case "System.Char", "System.String"
                    feldTyp = dbFeldTyp.typText

                Case "System.DateTime", "System.TimeSpan"
                    feldTyp = dbFeldTyp.typDatumUhrzeit

                Case "System.Byte", "System.Int16", "System.Int32",
                 "System.Int64", "System.SByte", "System.UInt16",
                 "System.UInt32", "System.UInt64"
                    feldTyp = dbFeldTyp.typGanzeZahl

                Case "System.Decimal", "System.Double", "System.Single"
                    feldTyp = dbFeldTyp.typDezimalzahl

                Case Else
                    feldTyp = dbFeldTyp.typText

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return feldTyp
    End Function

    Public Function md5HashBerechnen(ByVal text As String) As String
        Dim hash As String = ""
        Dim prov As MD5CryptoServiceProvider

        md5HashBerechnen = ""

        Try

            prov = New MD5CryptoServiceProvider
            prov.ComputeHash(stringToBytes(text))

            For i As Integer = 0 To prov.Hash.Length - 1
                hash &= Hex(prov.Hash(i)).PadLeft(2, "0"c)
            Next

            md5HashBerechnen = hash

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Public Function sha1HashBerechnen(ByVal text As String) As String
        Dim hash As String = ""
        Dim prov As SHA1CryptoServiceProvider

        sha1HashBerechnen = ""

        Try

            prov = New SHA1CryptoServiceProvider
            prov.ComputeHash(stringToBytes(text))

            For i As Integer = 0 To prov.Hash.Length - 1
                hash &= Hex(prov.Hash(i)).PadLeft(2, "0"c)
            Next

            sha1HashBerechnen = hash

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    'gibt das Minimum von zwei Werten zurück
    Function MinimumInt(ByVal a As Integer, ByVal b As Integer) As Integer
        MinimumInt = Nothing

        Try

            If a < b Then MinimumInt = a Else MinimumInt = b

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Prüft ob der Pfad für die Backups korrekt eingestellt ist!
    ''' </summary>
    ''' <param name="backupPfad"></param>
    Public Function checkBackupPfad(backupPfad As String) As Boolean
        Dim retVal As Boolean = False

        Try

            If backupPfad = "" Then

                aBMsgBox("Bitte stellen Sie unbedingt in den Arbeitsplatz-Einstellungen den korrekten Pfad für den Backup-Ordner ein!", "", "", "", False, MessageBoxImage.None, False)
                Exit Function

            Else

                retVal = True

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return retVal
    End Function


    ''' <summary>
    ''' Wandelt einen ASCII-oder RTF-String in ein Flow-Document um
    ''' </summary>
    ''' <param name="text">der zu konvertierende String</param>
    ''' <param name="doc">der Flow-Document in den konvertiert wird</param>
    ''' <remarks></remarks>
    Public Sub asciiOrRtfToDoc(ByVal text As String, ByVal doc As FlowDocument)

        Try

            If text = "" OrElse Left(text, 5) <> "{\rtf" Then

                'wenn der String leer ist dann kann die Konvertierung so nicht durchgeführt werden
                'es wird vorher ein CRLF in den Doc geschrieben - und das wird dann konvertiert
                If text = "" Then text = vbNewLine

                'zuerst in den Flow-Document den String übertragen
                Dim tr As New TextRange(doc.ContentStart, doc.ContentEnd)
                tr.Text = text

                'dann ins RTF-Format konvertieren
                text = docToRtf(doc, False)

            End If

            'rtf-String als Stream ausgeben
            Dim bytes() As Byte = stringToBytes(text)
            Dim ms As New MemoryStream(bytes)
            Dim tr2 As New TextRange(doc.ContentStart, doc.ContentEnd)
            tr2.Load(ms, DataFormats.Rtf)
            ms.Close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' wandelt eine Flow-Document in einen RTF-String um
    ''' </summary>
    ''' <param name="doc">umzuwandelnde Flow-Document</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function docToRtf(ByVal doc As FlowDocument, Optional ByVal checkLeer As Boolean = True) As String
        Dim text As String = ""

        Try

            'Document in Stream überführen
            Dim tr As New TextRange(doc.ContentStart, doc.ContentEnd)
            If checkLeer AndAlso cutWhitespaces(tr.Text) = "" Then Return text

            Dim ms As New MemoryStream
            tr.Save(ms, DataFormats.Rtf)
            Dim bytes() As Byte = ms.ToArray
            ms.Close()

            'in String konvertieren ausgeben
            text = bytesToString(bytes)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return text
    End Function


End Module
