' Stand-in for the MarkupConverter library (WPF-based RTF <-> HTML conversion through XAML/FlowDocument), with the
' two members that elteTra's ModulFormatKonverter calls. RTF is read and written by WPF's TextRange; HTML is
' mapped to and from the FlowDocument's paragraphs, lists, tables, bold/italic/underline text and line breaks.
Namespace MarkupConverter

    Public Class RtfToHtmlConverter

        Public Shared Function ConvertRtfToHtml(rtfText As String) As String
            Dim doc As New FlowDocument
            Using ms As New MemoryStream(Text.Encoding.Default.GetBytes(rtfText))
                Call New TextRange(doc.ContentStart, doc.ContentEnd).Load(ms, DataFormats.Rtf)
            End Using
            Dim html As New Text.StringBuilder("<html><body>")
            blocksToHtml(doc.Blocks, html)
            Return html.Append("</body></html>").ToString()
        End Function

        Private Shared Sub blocksToHtml(blocks As IEnumerable(Of Block), html As Text.StringBuilder)
            For Each b In blocks
                If TypeOf b Is Paragraph Then
                    html.Append("<p>")
                    inlinesToHtml(DirectCast(b, Paragraph).Inlines, html)
                    html.Append("</p>")
                ElseIf TypeOf b Is List Then
                    Dim tag As String = If(DirectCast(b, List).MarkerStyle = TextMarkerStyle.Decimal, "ol", "ul")
                    html.Append("<" & tag & ">")
                    For Each li In DirectCast(b, List).ListItems
                        html.Append("<li>")
                        blocksToHtml(li.Blocks, html)
                        html.Append("</li>")
                    Next
                    html.Append("</" & tag & ">")
                ElseIf TypeOf b Is Table Then
                    html.Append("<table>")
                    For Each zeile In DirectCast(b, Table).RowGroups.SelectMany(Function(g) g.Rows)
                        html.Append("<tr>")
                        For Each zelle In zeile.Cells
                            html.Append("<td>")
                            blocksToHtml(zelle.Blocks, html)
                            html.Append("</td>")
                        Next
                        html.Append("</tr>")
                    Next
                    html.Append("</table>")
                ElseIf TypeOf b Is Section Then
                    blocksToHtml(DirectCast(b, Section).Blocks, html)
                End If
            Next
        End Sub

        Private Shared Sub inlinesToHtml(inlines As IEnumerable(Of Inline), html As Text.StringBuilder)
            For Each i In inlines
                If TypeOf i Is Run Then
                    ' Only bold, italic and underline reach the HTML. Font family, size, colour
                    ' and alignment are dropped, whereas the library's XAML-to-HTML step writes
                    ' such properties as CSS styles.
                    Dim fett As Boolean = i.FontWeight.ToOpenTypeWeight() >= FontWeights.Bold.ToOpenTypeWeight()
                    Dim kursiv As Boolean = i.FontStyle = FontStyles.Italic
                    Dim unterstrichen As Boolean = i.TextDecorations IsNot Nothing AndAlso i.TextDecorations.Any(Function(d) d.Location = TextDecorationLocation.Underline)
                    html.Append(If(fett, "<b>", "") & If(kursiv, "<i>", "") & If(unterstrichen, "<u>", ""))
                    html.Append(Net.WebUtility.HtmlEncode(DirectCast(i, Run).Text))
                    html.Append(If(unterstrichen, "</u>", "") & If(kursiv, "</i>", "") & If(fett, "</b>", ""))
                ElseIf TypeOf i Is LineBreak Then
                    html.Append("<br/>")
                ElseIf TypeOf i Is Span Then
                    inlinesToHtml(DirectCast(i, Span).Inlines, html)
                End If
            Next
        End Sub
    End Class

    Public Class HtmlToRtfConverter

        Private Shared ReadOnly blockTags As String() = {"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "tr", "table", "ul", "ol", "body"}

        Public Shared Function ConvertHtmlToRtf(htmlText As String) As String
            Dim doc As New FlowDocument
            Dim absatz As Paragraph = Nothing
            Dim fett As Integer = 0, kursiv As Integer = 0, unterstrichen As Integer = 0
            Dim html As String = Text.RegularExpressions.Regex.Replace(htmlText, "<(head|style|script)[^>]*>.*?</\1\s*>|<!--.*?-->", "", Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(html, "<(/?)(\w+)[^>]*>|([^<]+)")
                Dim tag As String = m.Groups(2).Value.ToLower()
                Dim schluss As Integer = If(m.Groups(1).Value = "/", -1, 1)
                If m.Groups(3).Success Then
                    Dim inhalt As String = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(m.Groups(3).Value, "\s+", " "))
                    If inhalt.Trim() = "" AndAlso absatz Is Nothing Then Continue For
                    If absatz Is Nothing Then
                        absatz = New Paragraph
                        doc.Blocks.Add(absatz)
                    End If
                    Dim r As New Run(inhalt)
                    If fett > 0 Then r.FontWeight = FontWeights.Bold
                    If kursiv > 0 Then r.FontStyle = FontStyles.Italic
                    If unterstrichen > 0 Then r.TextDecorations = TextDecorations.Underline
                    absatz.Inlines.Add(r)
                ElseIf tag = "br" Then
                    If absatz Is Nothing Then
                        absatz = New Paragraph
                        doc.Blocks.Add(absatz)
                    End If
                    absatz.Inlines.Add(New LineBreak)
                ElseIf tag = "b" OrElse tag = "strong" Then
                    fett = Math.Max(0, fett + schluss)
                ElseIf tag = "i" OrElse tag = "em" Then
                    kursiv = Math.Max(0, kursiv + schluss)
                ElseIf tag = "u" Then
                    unterstrichen = Math.Max(0, unterstrichen + schluss)
                ElseIf blockTags.Contains(tag) Then
                    ' List, table and row tags only close the current paragraph, so lists and
                    ' tables come back as plain paragraphs. Because td is not in blockTags, the
                    ' cells of a row run together in one paragraph. The library's HTML-to-XAML
                    ' step builds List and Table elements instead.
                    absatz = Nothing
                End If
            Next
            Using ms As New MemoryStream
                Call New TextRange(doc.ContentStart, doc.ContentEnd).Save(ms, DataFormats.Rtf)
                Return Text.Encoding.Default.GetString(ms.ToArray())
            End Using
        End Function
    End Class
End Namespace
