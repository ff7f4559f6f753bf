' Turns icon names into image sources. checkIconDatei maps a name to a path: an empty name or "0"
' gives an empty string, and a rooted or drive path is returned unchanged. A whole number becomes
' a numbered .ico, and any other name becomes a file under the application's Resources component
' path. getIcon picks the URI kind from that path, and loadBitmap builds the BitmapImage.
Option Compare Text
Imports System.Windows
Imports elteTra
Imports System.Windows.Media.Imaging

Public Module ModulIcons

    Public Const iconOrdner As String = "dalteVio"


    Public Function getIcon(ByVal datei As String) As BitmapImage
        getIcon = Nothing
        Try
            datei = checkIconDatei(datei)
            If datei = "" Then Return Nothing
            ' A colon as the second character marks a drive path such as "C:\...", which needs an
            ' absolute URI; component paths are relative.
            getIcon = loadBitmap(datei, If(Mid(datei, 2, 1) = ":", UriKind.Absolute, UriKind.Relative))
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function checkIconDatei(datei As String) As String
        checkIconDatei = ""
        Try
            If datei = "" Or datei = "0" Then Return ""
            If Left(datei, 1) <> "/" And _
                       Left(datei, 1) <> "\" And _
                       Mid(datei, 2, 1) <> ":" Then
                Dim IconUri As String

                IconUri = "/" & "dalteVio" & ";component" & "/Resources"
                ' A whole number selects a numbered icon: "12" gives
                ' "/dalteVio;component/Resources/Icons/Icon12.ico".
                If istGanzeZahl(datei, False) Then
                    checkIconDatei = IconUri & "/Icons/Icon" & datei & ".ico"
                Else
                    checkIconDatei = IconUri & "/" & datei
                End If
            Else
                checkIconDatei = datei
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function getImageCtl(ByVal datei As String) As Controls.Image
        getImageCtl = New Controls.Image
        Try
            getImageCtl.Source = getIcon(datei)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
    Public Function loadBitmap(ByVal datei As String, Optional ByVal dateiArt As UriKind = UriKind.Absolute, Optional ByVal cache As BitmapCacheOption = BitmapCacheOption.Default, Optional ByVal hideError As Boolean = False) As BitmapImage
        Dim bitmap As New BitmapImage
        loadBitmap = Nothing
        Try
            ' CacheOption and UriSource must be set between BeginInit and EndInit. A failure while
            ' building returns Nothing, reported unless hideError is set.
            bitmap.BeginInit()
            bitmap.CacheOption = cache
            bitmap.UriSource = New Uri(datei, dateiArt)
            bitmap.EndInit()
            loadBitmap = bitmap
        Catch ex As Exception
            If Not hideError Then ModulMeldung.showError(ex)
        End Try
    End Function
End Module
