' Writes a simple HTML document in order to a UTF-8 file through one StreamWriter, with no
' in-memory tree. create opens the file and writes the head with a fixed table style and an
' opening body tag. The tag, table, row, cell and text methods then append markup in call order,
' and close writes the closing body and html tags and releases the file. Callers must pair start
' and end calls themselves, since nothing checks nesting. Each method catches its own exceptions
' and reports them through showError.
Option Compare Text
Imports elteTra
Imports elteTra.ModulTrace
Imports elteTra.ModulMeldung
Imports System.IO
Imports System.Text
Imports System.Windows

Public Class ClassHtml
    ' Codeblock einer HTML-Datei erzeugen
    Private actTiefe As Integer
    Private actTextWriter As StreamWriter

    ' einen neue HTML-Datei anlegen
    Function create(ByVal title As String, ByVal datei As String, Optional ByVal schriften As String = "Arial, Verdana, Helvetica", Optional ByVal size As String = "10pt") As Boolean
        ' Returns False only when an exception reaches this method, such as the file not being
        ' deletable or openable. Write failures inside the helpers are reported there and leave
        ' the result True.
        create = False
        Try
            ' Closing first finishes any document still open, so a second create ends the first
            ' file with its body and html closing tags.
            Me.close() : If ModulDatei.existDatei(datei) Then ModulDatei.deleteFile(datei, True, False)
            actTextWriter = New StreamWriter(datei, False, Encoding.UTF8) : startTag("html") : startTag("head")
            If title <> "" Then startTag("title") : insertCode(title) : endTag("title")
            ' The CSS sits inside an HTML comment and defines the standardKlasse class that
            ' startTabelle assigns; the font list and size are inserted as given.
            insertCode("<style type=""text/css""><!--" & vbCrLf)
            insertCode("table.standardKlasse { border-collapse: collapse; border: 1px solid #d3d3d3; font-family: " & schriften & "; font-size: " & size & " }" & vbCrLf)
            insertCode("--></style>" & vbCrLf)
            ' The body tag is built piece by piece so it can carry an attribute, giving <body
            ' bgcolor="#FFFFFF">.
            endTag("head") : openTag("body") : setTagPara("bgcolor", "#FFFFFF") : closeTag() : create = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Sub close()
        Try
            If actTextWriter Is Nothing Then Exit Sub ' not open
            ' The closing tags are written before the writer closes, so they reach the file.
            ' Clearing the field makes a second close return early.
            Me.endTag("body") : endTag("html") : actTextWriter.Close() : actTextWriter = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub openTag(ByVal tag As String)
        Try
            write("<" & tag)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub setTagPara(ByVal bezeichnung As String, ByVal wert As String)
        Try
            ' Writes a leading space and the value in double quotes, exactly as given, so it
            ' belongs between openTag and closeTag.
            write(" " & bezeichnung & "=""" & wert & """")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub closeTag()
        Try
            write(">")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub insertCode(ByVal daten As String)
        Try
            write(daten)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub endTag(ByVal tag As String)
        Try
            ' Only closing tags add a line break, so markup between a start tag and its end tag
            ' stays on one line.
            write("</" & tag & ">" & vbCrLf)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub startTag(ByVal tag As String)
        Try
            write("<" & tag & ">")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub setAusrichtung(ByVal ausrichtung As HorizontalAlignment)
        Try
            Dim ausr As String
            Select Case ausrichtung
                Case HorizontalAlignment.Center : ausr = "center"
                Case HorizontalAlignment.Left : ausr = "left"
                Case HorizontalAlignment.Right : ausr = "right"
                Case Else : Exit Sub
            End Select
            setTagPara("align", ausr)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' Eine neue Tabelle anlegen
    Sub startTabelle(Optional ByVal breiteProzent As Integer = 100)
        Try
            openTag("table") : setTagPara("class", "standardKlasse") : setTagPara("width", breiteProzent & "%") : closeTag() : actTiefe += 1
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub endTabelle()
        Try
            endTag("table") : actTiefe -= 1
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' Anweisung zum Anlegen einer Tabellenzeile
    Sub startZeile()
        Try
            startTag("tr")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub endZeile()
        Try
            endTag("tr")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' Anweisung zum Anlegen einer Tabellenspalte 
    Enum htmlSpalteAusrichtung
        top = 1
        center = 2
        bottom = 3
    End Enum


    Sub startSpalte(Optional ByVal spaltenAnzahl As Integer = 1, Optional ByVal links As Boolean = True, Optional ByVal rechts As Boolean = True,
                    Optional ByVal oben As Boolean = True, Optional ByVal unten As Boolean = True, Optional ByVal backColor As String = "",
                    Optional ByVal spalteAusrichtung As htmlSpalteAusrichtung = htmlSpalteAusrichtung.center)
        Try
            openTag("td")
            ' colspan is left out for the default of 1.
            If spaltenAnzahl <> 1 Then setTagPara("colspan", spaltenAnzahl)
            ' vertikale Ausrichtung
            Dim vertAusrichtung As String
            Select Case spalteAusrichtung
                Case htmlSpalteAusrichtung.top : vertAusrichtung = "top"
                Case htmlSpalteAusrichtung.bottom : vertAusrichtung = "bottom"
                ' center, the default, writes no valign and leaves the browser's default vertical
                ' alignment.
                Case Else : vertAusrichtung = ""
            End Select
            If vertAusrichtung <> "" Then setTagPara("valign", vertAusrichtung)
            ' Rahmen
            Dim style As String = ""
            ' With all four flags True the style becomes "border-left: 1px solid;border-right: 1px
            ' solid;border-top: 1px solid;border-bottom: 1px solid"; the style attribute is
            ' written even when empty.
            insertStyle(style, links, "left") : insertStyle(style, rechts, "right") : insertStyle(style, oben, "top") : insertStyle(style, unten, "bottom")
            ' With no border flags and backColor #EEE the style becomes "; background-color:
            ' #EEE".
            If backColor <> "" Then style &= "; background-color: " & backColor
            setTagPara("style", style) : closeTag()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' style grows with each call, and the semicolon separator is added only when style already
    ''' holds something.
    ''' </summary>
    Private Sub insertStyle(ByRef style As String, ByVal flag As Boolean, ByVal paraName As String)
        Try
            If flag Then
                If style <> "" Then style &= ";"
                style &= "border-" & paraName & ": 1px solid"
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub endSpalte()
        Try
            endTag("td")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' eine Tabellenspalte einfügen
    Sub insertTabellenSpalte(ByVal text As String, Optional ByVal ausrichtung As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal fett As Boolean = False,
                                Optional ByVal spaltenAnzahl As Integer = 1, Optional ByVal links As Boolean = True, Optional ByVal rechts As Boolean = True, Optional ByVal oben As Boolean = True,
                                Optional ByVal unten As Boolean = True, Optional ByVal backColor As String = "")
        Try
            ' Writes a single cell, so calls belong between startZeile and endZeile.
            startSpalte(spaltenAnzahl, links, rechts, oben, unten, backColor)
            insertText(text, ausrichtung, fett)
            endSpalte()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ' eine Tabellenzeile einfügen
    Sub insertTabellenZeile(ByVal text As String, Optional ByVal ausrichtung As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal fett As Boolean = False, Optional spaltenAnzahl As Integer = 1, Optional backColor As String = "")
        Try
            ' Produces a complete one-cell row with all four borders, spanning spaltenAnzahl
            ' columns.
            startZeile() : startSpalte(spaltenAnzahl, True, True, True, True, backColor) : insertText(text, ausrichtung, fett) : endSpalte() : endZeile()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Sub insertText(ByVal text As String, Optional ByVal ausrichtung As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal fett As Boolean = False)
        Try
            ' Nothing for an enum is its zero value, HorizontalAlignment.Left, so left-aligned
            ' text gets no <p> wrapper. Center, Right and Stretch are wrapped, and Stretch gets a
            ' <p> without an align attribute.
            Dim flagAusrichtung As Boolean = (ausrichtung <> Nothing)
            If flagAusrichtung Then openTag("p") : setAusrichtung(ausrichtung) : closeTag()
            If fett Then startTag("b")
            ' falls gar nichts darin steht, wird die Zeile dennoch eingefügt, da sie sonst verschwindet
            If text = "" Then text = "&nbsp;"
            insertCode(text)
            If fett Then endTag("b")
            If flagAusrichtung Then endTag("p")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' insertText writes this as &amp;nbsp; without a paragraph, because the alignment defaults to
    ''' Left.
    ''' </summary>
    Sub insertLeerzeile()
        Try
            insertText("")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Function write(ByVal Daten As String) As Boolean
        write = False
        Try
            actTextWriter.Write(Daten) : write = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Class
