' Loads and saves free-form notes as files in the application's notes folder. Both paths create
' that folder on the server when it is missing, then open a file dialog filtered to .rtf and .txt.
' The string overload of notizenLaden does the dialog and the read; the RichTextBox overload
' builds on it and inserts the result into the box's selection. notizenSpeichern writes the given
' text, reduced to plain text when the chosen file ends in txt. Each function returns True only
' after the file was read or written, and False on a missing applikationUI, an empty path or an
' exception.
Option Compare Text

Imports System.Windows
Imports System.IO

Imports elteTra
Public Module ModulTexteditor

    '#################################################################################################################################
    Public Function notizenLaden(ByVal vaterFrm As Window, ByVal applikationUI As ClassApplikationUI, ByRef text As String) As Boolean
        Dim ret As Boolean = False

        Try
            ' Without an application context there is no notes path, so the function returns False
            ' without showing a dialog.
            If applikationUI Is Nothing Then Exit Function
            '===> Notizen-Pfad bestimmen
            Dim notizenPfad As String = applikationUI.actApplikation.getNotizenPfad(True)
            If Not applikationUI.actApplikation.existOrdnerServer(notizenPfad) Then
                applikationUI.actApplikation.createOrdnerServer(notizenPfad, False)
            End If

            '===> Abfrage nach dem Arbeitsverzeichnis
            Dim pfad As String = ModulAppSonstiges.DateiAuswahlEx(applikationUI, False, "Notizen laden ...", notizenPfad, "", "RTF-Dateien (*.rtf)|*.rtf|Text-Dateien (*.txt)|*.txt", Nothing, True, vaterFrm, "")

            ' An empty path ends the load with False and leaves text unchanged.
            If pfad = "" Then Exit Function

            '===> Datei laden ...
            text = applikationUI.actApplikation.loadTextServer(pfad, False)

            ret = True

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return ret
    End Function
    Public Function notizenLaden(ByVal vaterFrm As Window, ByVal applikationUI As ClassApplikationUI, ByVal richtext As System.Windows.Controls.RichTextBox) As Boolean
        Dim text As String = ""
        Dim memoryStream As MemoryStream = Nothing
        
        ' Assigning to the function name sets the result that each Exit Function below returns.
        notizenLaden = False
        
        Try
            '===> Text laden
            If Not notizenLaden(vaterFrm, applikationUI, text) Then Exit Function

            '===> text laden
            Dim byteArray As Byte() = stringToBytes(text)
            memoryStream = New MemoryStream(byteArray)
            ' Loads into the selection as RTF, or as plain text when the text does not start with
            ' "{\rtf", replacing only the selected content and not the whole document.
            If Left(text, 5) = "{\rtf" Then
                richtext.Selection.Load(memoryStream, DataFormats.Rtf)
            Else
                richtext.Selection.Text = text
            End If

            notizenLaden = True

        Catch ex As Exception
            Call showError(ex)

        Finally
            ' Closed in Finally so the stream is released even when Selection.Load throws.
            If memoryStream IsNot Nothing Then
                memoryStream.Close()
            End If
        End Try

    End Function
    '#################################################################################################################################
    Public Function notizenSpeichern(ByVal vaterFrm As Window, ByVal applikationUI As ClassApplikationUI, ByVal notizen As String) As Boolean
        Dim ret As Boolean = False

        Try

            If applikationUI Is Nothing Then Exit Function
            Dim notizenPfad As String = applikationUI.actApplikation.getNotizenPfad(True)
            If Not applikationUI.actApplikation.existOrdnerServer(notizenPfad) Then
                applikationUI.actApplikation.createOrdnerServer(notizenPfad, False)
            End If

            Dim pfad As String = ModulAppSonstiges.DateiAuswahlEx(applikationUI, True, "Notizen speichern ...", notizenPfad, "", "RTF-Dateien (*.rtf)|*.rtf|Text-Dateien (*.txt)|*.txt", Nothing, True, vaterFrm, "")

            If pfad = "" Then Exit Function

            ' Option Compare Text makes this comparison case-insensitive, so a .TXT file also gets
            ' the plain-text conversion.
            If getExtension(pfad) = "txt" Then
                notizen = asciiOrRtfToString(notizen)
            End If
            ' An .rtf name or any other extension stores the text exactly as it was passed in.
            applikationUI.actApplikation.saveTextServer(pfad, notizen, False)

            ret = True

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return ret
    End Function

'#################################################################################################################################
End Module
