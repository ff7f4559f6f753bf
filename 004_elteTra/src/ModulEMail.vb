' Sends mail in two ways: OpenMail passes a mailto link to the shell so that the user's mail
' program opens a prefilled message, and sendMail builds a MailMessage and delivers it over SMTP
' with SSL. URLPathEncode and Hex2 percent-encode the subject and body of that link. RawMessage
' lets sendMail return the finished message text by writing the message once more into a temporary
' pickup folder. Exceptions are reported through showError and give a False result.
Option Compare Text
Imports System.Net
Imports System.Net.Mail


Public Module ModulEMail


    Public Function OpenMail(ByVal MailTo As String, _
                             Optional ByVal Subject As String = "", _
                             Optional ByVal CC As String = "", _
                             Optional ByVal BCC As String = "", _
                             Optional ByVal Body As String = "") As Boolean
        Dim url As String = ""
        OpenMail = False

        Try
            ' Only this part starts with "?", and every later part starts with "&". CC and BCC are
            ' appended without encoding.
            If Subject <> "" Then url = "?Subject=" & URLPathEncode(Subject)
            If CC <> "" Then url = url & "&CC=" & CC
            If BCC <> "" Then url = url & "&BCC=" & BCC
            If Body <> "" Then url = url & "&Body=" & URLPathEncode(Body)
            ' Overwrites the first character with "?". Without a subject, "&CC=x" becomes "?CC=x".
            ' With a subject, the first character is already "?", so nothing changes.
            If url <> "" Then Mid(url, 1) = "?"

            ' The result is whatever openDokumentShell reports. After an exception it stays False.
            OpenMail = openDokumentShell("mailto:" & MailTo & url, AppWinStyle.MaximizedFocus, "")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function sendMail(ByVal absender As String, _
                             ByVal empfänger As String, _
                             ByVal cc As String, _
                             ByVal bcc As String, _
                             ByVal betreff As String, _
                             ByVal htmlText As String, _
                             ByVal plainText As String, _
                             ByVal smtpHost As String, _
                             ByVal smtpBenutzer As String, _
                             ByVal smtpKennwort As String, _
                             Optional ByRef rawText As String = Nothing, _
                             Optional ByVal anhänge As String() = Nothing) As Boolean


        sendMail = False
        Dim mail As System.Net.Mail.MailMessage = Nothing
        Dim smtp As System.Net.Mail.SmtpClient = Nothing

        Try

            ' A missing recipient returns False without any message.
            If empfänger = "" Then Exit Function

            mail = New System.Net.Mail.MailMessage(absender, empfänger, betreff, plainText)
            If cc <> "" Then mail.CC.Add(cc)
            If bcc <> "" Then mail.Bcc.Add(bcc)
            mail.Subject = betreff
            ' The plain text stays the main body. The HTML is added as an alternate view marked
            ' text/html in UTF-8, so a mail client can choose either one.
            If htmlText <> "" Then
                Dim view As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(htmlText)
                view.ContentType.MediaType = System.Net.Mime.MediaTypeNames.Text.Html
                view.ContentType.CharSet = System.Text.Encoding.UTF8.WebName
                mail.AlternateViews.Add(view)
            End If

            If Not anhänge Is Nothing Then
                ' Each entry is a file path. A file that can't be opened throws here, before
                ' anything is sent, and the function returns False.
                For Each anhang In anhänge
                    mail.Attachments.Add(New System.Net.Mail.Attachment(anhang))
                Next
            End If

            smtp = New System.Net.Mail.SmtpClient(smtpHost)
            smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            ' Credentials are set only when a user name is given. Otherwise the client keeps its
            ' default ones. SSL is switched on in every case.
            If smtpBenutzer <> "" Then
                smtp.UseDefaultCredentials = False
                smtp.Credentials = New System.Net.NetworkCredential(smtpBenutzer, smtpKennwort)
            End If
            smtp.EnableSsl = True

            smtp.Send(mail)

            ' To get the raw text back, a caller must pass a non-Nothing string, even "". The
            ' default Nothing skips this step.
            If Not rawText Is Nothing Then
                Using stream As New System.IO.StreamReader(mail.RawMessage())
                    rawText = stream.ReadToEnd()
                End Using
            End If

            sendMail = True

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Runs on every path, including the early exit for an empty recipient, where both
            ' objects are still Nothing.
            If Not mail Is Nothing Then mail.Dispose()
            If Not smtp Is Nothing Then smtp.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' RFC-822-Text einer Mail: sie wird in ein eigenes Pickup-Verzeichnis im Temp-Ordner geschrieben und als .eml zurückgelesen
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function RawMessage(mail As MailMessage) As System.IO.Stream
        ' Each call gets a new GUID-named folder, so parallel calls never read each other's .eml
        ' files.
        Dim ordner As String = System.IO.Path.Combine(getTempOrdnerSystem(), newGUID())
        System.IO.Directory.CreateDirectory(ordner)
        Try
            Using smtp As New SmtpClient With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = ordner}
                smtp.Send(mail)
            End Using
            ' The folder is new and receives this one message, so the first .eml is that message.
            ' Its bytes are copied into memory before the Finally block deletes the folder, so the
            ' returned stream does not depend on the file.
            Return New System.IO.MemoryStream(System.IO.File.ReadAllBytes(System.IO.Directory.GetFiles(ordner, "*.eml")(0)))
        Finally
            System.IO.Directory.Delete(ordner, True)
        End Try
    End Function


    Private Function URLPathEncode(ByVal Text As String) As String
        Dim PStr As String = ""

        Try


            ' Walks from the end, so inserting "%XX" (which makes Text longer) does not shift
            ' positions that are still to be visited.
            For PI As Integer = Len(Text) To 1 Step -1
                Dim PC As String = Mid(Text, PI, 1)
                Dim KC As Integer = Asc(UCase(PC))
                ' After UCase, codes 48–57 and 65–90 cover digits and letters of both cases. These
                ' stay unchanged.
                If (KC < 48 Or KC > 57) And (KC < 65 Or KC > 90) Then
                    ' Characters in this list also stay. Everything else is replaced: a space
                    ' (code 32) becomes "%20", so "a b" becomes "a%20b".
                    If InStr("!#$*-./:?@_~", PC, vbTextCompare) = 0 Then
                        'Restlichen Sonderzeichen in HEX-Werte 
                        Text = Left(Text, PI - 1) & "%" & Hex2(Asc(PC)) & Mid(Text, PI + 1)
                    End If
                End If
            Next

            URLPathEncode = Text

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Private Function Hex2(ByVal n As Integer) As String
        Hex2 = ""

        Try

            ' If bits in &HF0 are set, Hex already returns two digits. Otherwise a zero is put in
            ' front: 10 gives "0A", while 32 gives "20".
            If (n And &HF0) Then
                Hex2 = Hex(n)
            Else
                Hex2 = "0" & Hex(n)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Module
