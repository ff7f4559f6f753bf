' Converts between RTF, HTML and plain text. The conversions have to run on an STA thread, which
' WPF objects such as FlowDocument require. So rtfToText, rtfToHtml and htmlToRtf put the input
' into a small holder object. When the calling thread is not STA, they run the matching conversion
' on a new STA thread and wait for it to finish. asciiOrRtfToString is the entry point for text
' that may or may not be RTF. Each public function returns an empty string when the conversion
' throws, after showError.
Option Compare Text
Imports System.Threading
Imports System.Windows.Threading
Public Module ModulFormatKonverter

    ''' <summary>
    ''' Input and output live in fields because a thread started on a parameterless method can
    ''' neither take arguments nor return a value. The worker writes its result into a field, and
    ''' the caller reads that field after Join.
    ''' </summary>
    Private Class ClassRtfHtmlKonverter
        Public actRtf As String
        Public actHtml As String
        Public actText As String

        Public Sub rtfToText()
            Me.actText = konvertRtfToText(Me.actRtf)
        End Sub

        Public Sub rtfToHtml()
            Me.actHtml = ConvertRtfToHtml(Me.actRtf)
        End Sub

        Public Sub htmlToRtf()
            Me.actRtf = ConvertHtmlToRtf(Me.actHtml)
        End Sub
    End Class

    Public Function konvertRtfToText(ByVal rtf As String) As String
        Dim ms As System.IO.MemoryStream = Nothing

        Dim byteData As Byte()
        Dim startPointer As System.Windows.Documents.TextPointer
        Dim endPointer As System.Windows.Documents.TextPointer

        Dim doc As New System.Windows.Documents.FlowDocument()

        konvertRtfToText = ""

        Try
            byteData = stringToBytes(rtf)
            ms = New System.IO.MemoryStream(byteData)
            startPointer = doc.ContentStart
            endPointer = doc.ContentEnd
            ' The range covers the whole empty document, so Load replaces it with the parsed RTF,
            ' and Text then returns its plain text.
            Dim textrange = New System.Windows.Documents.TextRange(startPointer, endPointer)
            textrange.Load(ms, System.Windows.DataFormats.Rtf)

            konvertRtfToText = textrange.Text


        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Closes the stream on every path, including a failed Load.
            If Not ms Is Nothing Then ms.Close()
        End Try

    End Function

    Public Function ConvertRtfToHtml(ByVal rtfText As String) As String
        ConvertRtfToHtml = ""

        Try
            ConvertRtfToHtml = MarkupConverter.RtfToHtmlConverter.ConvertRtfToHtml(rtfText)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function ConvertHtmlToRtf(ByVal htmlText As String) As String
        ConvertHtmlToRtf = ""

        Try
            ConvertHtmlToRtf = MarkupConverter.HtmlToRtfConverter.ConvertHtmlToRtf(htmlText)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function rtfToText(ByVal rtfText As String) As String
        Dim kRH As ClassRtfHtmlKonverter

        rtfToText = ""

        Try
            kRH = New ClassRtfHtmlKonverter
            kRH.actRtf = rtfText

            ' Not STA: the conversion runs on a new STA thread. If the caller is already STA, it
            ' runs inline.
            If Threading.Thread.CurrentThread.GetApartmentState <> ApartmentState.STA Then
                Dim thread As New System.Threading.Thread(AddressOf kRH.rtfToText)
                thread.SetApartmentState(ApartmentState.STA)
                thread.Start()
                ' Join blocks until the worker has finished, so actText is filled before it is
                ' read below.
                thread.Join()
                thread.Abort()
            Else
                kRH.rtfToText()
            End If

            rtfToText = kRH.actText
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function rtfToHtml(ByVal rtfText As String) As String
        Dim kRH As ClassRtfHtmlKonverter

        rtfToHtml = ""

        Try
            kRH = New ClassRtfHtmlKonverter
            kRH.actRtf = rtfText

            ' Same thread handling as rtfToText, here filling actHtml.
            If Threading.Thread.CurrentThread.GetApartmentState <> ApartmentState.STA Then
                Dim thread As New System.Threading.Thread(AddressOf kRH.rtfToHtml)
                thread.SetApartmentState(ApartmentState.STA)
                thread.Start()
                thread.Join()
                thread.Abort()
            Else
                kRH.rtfToHtml()
            End If

            rtfToHtml = kRH.actHtml
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function htmlToRtf(ByVal htmlText As String) As String
        Dim kRH As ClassRtfHtmlKonverter

        htmlToRtf = ""

        Try
            kRH = New ClassRtfHtmlKonverter
            kRH.actHtml = htmlText

            ' Same thread handling again, here filling actRtf from actHtml.
            If Threading.Thread.CurrentThread.GetApartmentState <> ApartmentState.STA Then
                Dim thread As New System.Threading.Thread(AddressOf kRH.htmlToRtf)
                thread.SetApartmentState(ApartmentState.STA)
                thread.Start()
                thread.Join()
                thread.Abort()
            Else
                kRH.htmlToRtf()
            End If

            htmlToRtf = kRH.actRtf
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    Public Function asciiOrRtfToString(ByVal text As String) As String
        asciiOrRtfToString = ""

        Try
            ' Text counts as RTF only when it starts with "{\rtf", and Option Compare Text makes
            ' that test case-insensitive. Empty text and anything else, such as "Hallo", is
            ' returned unchanged.
            If text = "" OrElse Left(text, 5) <> "{\rtf" Then
                asciiOrRtfToString = text
            Else
                asciiOrRtfToString = rtfToText(text)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
