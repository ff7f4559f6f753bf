Option Compare Text
Imports System.Windows.Documents
Imports dalteVio
Imports elteTra
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup


''' ----------------------------------------------------------------
''' <summary>
''' zur Koppelung von Fixed-Dokumenten für den Ausdruck etc.
''' Der Inhalt des Dokumentes wird nicht genormt
''' </summary>
''' <remarks></remarks>
''' ----------------------------------------------------------------
Public Class ClassFixedDokument

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' wird von Zeit zu Zeit aufgerufen, wenn ein neuer Seitenkopf gedruckt werden soll...
    ''' </summary>
    ''' <param name="ctl"></param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Event createKopf(ByRef ctl As FrameworkElement)


    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Das gekoppelte Druck-Dokument
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actDoku As New FixedDocument

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' jeder Seite ist ein Seiten-Nummer zugeordnet...
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actSeitenNr As Integer = 1

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Die aktuelle Seite
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private actSeite As PageContent

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' der Druckauftrag
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actPrintPara As ClassPrintPara

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' das Panel, mit dessen Hilfe zunächst eine Seite aufgebaut wird...
    ''' Aus der Druckerauflösung etc. ergibt sich der zoom (bzw. umgekehrt)
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private actSeitePanel As Canvas

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' die aktuell auf der Seite geführten StyleSet
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actStyleSet As ClassStyleSet

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' ein zuzuordnender Info-Text
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actInfo As String
    ''' <summary>
    ''' Stays True until the first row of a page is placed. insertZeile then draws the page
    ''' header and clears the flag, and seiteAbschließen sets it again.
    ''' </summary>
    Public actKopfEinfügen As Boolean = True

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' die Koordinaten, wobei der obere Seitenbereich für eine mögliche Überschrift frei bleiben sollte...
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Private actX As Double
    Private actY As Double

    ''' <summary>
    ''' Die zur Verfügung stehende Breite (und Höhe) der Seite (wird aus PrintPara gezogen)
    ''' </summary>
    Public actDx As Double
    Private actYMax As Double


    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Eine Zoom, mit dem alle darzustellenden Elemente vergrößert werden...
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public actZoom As Double


    Sub New(ByVal info As String, ByVal printPara As ClassPrintPara, ByVal styleSet As ClassStyleSet,
            Optional ByVal zoom As Double = 1)
        Try
            ' The document carries the same print ticket that print later hands to the dialog.
            actDoku.PrintTicket = printPara.actDruckTicket
            actInfo = info
            actStyleSet = styleSet
            actPrintPara = printPara
            actZoom = zoom

            actSeitePanel = New Canvas
            actSeitePanel.HorizontalAlignment = HorizontalAlignment.Left
            actSeitePanel.VerticalAlignment = VerticalAlignment.Top

            ' actX stays at the left margin on every page; only actY moves.
            actX = printPara.actLeftMargin
            actDx = printPara.actDruckDx
            ' This is the lowest Y a row may end at, with one footer line, scaled by the zoom,
            ' kept free below it. Example: top margin 50, printable height 1000, line height
            ' 20 and zoom 1.5 give 50 + 1000 - 30 = 1020, where the footer label starts.
            actYMax = printPara.actTopMargin + printPara.actDruckDy - (styleSet.actHöhe * actZoom)
            actY = printPara.actTopMargin

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' fügt den Seitenkopf ein...
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Sub insertSeitenkopf(ByVal kopfbreite As Double)
        Try

            Dim InfoLabel As ClassLabel
            If actInfo <> "" Then
                ' 0 means the full printable width actDx.
                If kopfbreite = 0 Then kopfbreite = actDx
                Dim style = actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleText)
                InfoLabel = New ClassLabel(actInfo, HorizontalAlignment.Center, style)
                InfoLabel.FontWeight = FontWeights.Bold
                InfoLabel.Margin = New Thickness(actX, actY, 0, 0)
                ' Both height and font size are multiplied by the zoom, so the info line
                ' scales with the page content.
                InfoLabel.Height = actStyleSet.actHöhe * actZoom
                InfoLabel.Width = kopfbreite
                InfoLabel.FontSize *= actZoom

                actSeitePanel.Children.Add(InfoLabel)
                actY += InfoLabel.Height
            End If

            'die Klasse, zzgl. des Kopfes ausgeben
            Dim ctlKopf As FrameworkElement = Nothing
            ' Subscribers may return a header control through the ByRef argument. If it is
            ' left as Nothing, only the info line is drawn.
            RaiseEvent createKopf(ctlKopf)
            If Not ctlKopf Is Nothing Then
                ' The control keeps its own margins, shifted by the current position.
                ctlKopf.Margin = New Thickness(actX + ctlKopf.Margin.Left, actY + ctlKopf.Margin.Top, ctlKopf.Margin.Right, ctlKopf.Margin.Bottom)
                actSeitePanel.Children.Add(ctlKopf)
                ' Margin.Top already includes actY, so assigning here moves actY past the
                ' header. Example: actY 80, original top margin 5, height 40 and bottom 5 give
                ' 85 + 40 + 5 = 130.
                actY = (ctlKopf.Margin.Top + ctlKopf.Height + ctlKopf.Margin.Bottom)
            End If


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub insertSeitenfuss()
        Try
            Dim style = actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleText)
            Dim InfoLabel As ClassLabel

            InfoLabel = New ClassLabel("Seite " & actSeitenNr, HorizontalAlignment.Center, style)
            ' The footer sits at actYMax, in the strip the constructor keeps free, and shows
            ' the current actSeitenNr.
            InfoLabel.Margin = New Thickness(actX, actYMax, 0, 0)
            InfoLabel.Height = actStyleSet.actHöhe * actZoom
            InfoLabel.Width = actDx
            InfoLabel.FontSize *= actZoom

            actSeitePanel.Children.Add(InfoLabel)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' fügt die anenzuhängende Zeile auf der Seite ein...
    ''' </summary>
    ''' <param name="ctl">das neue Control</param>
    ''' <param name="kopfbreite">kann für die anzuzeigende Breite (nicht größer als die PrintPara-Daten) angegeben werden</param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public Sub insertZeile(ByVal ctl As FrameworkElement, Optional ByVal kopfbreite As Double = 0)

        Try
            ' Measured with the row's original margins, before they are shifted below.
            Dim dy = ctl.Margin.Top + ctl.Height + ctl.Margin.Bottom
            ' The page break is checked before the header is placed. A row that does not fit
            ' starts a new page, and that page gets its own header.
            If actY + dy > actYMax Then
                seiteAbschließen()
            End If

            If actKopfEinfügen Then
                insertSeitenkopf(kopfbreite)
                actKopfEinfügen = False
            End If

            ' The row's own left and top margins are kept as offsets from the current position
            ' on the canvas.
            ctl.Margin = New Thickness(actX + ctl.Margin.Left, actY + ctl.Margin.Top, ctl.Margin.Right, ctl.Margin.Bottom)
            actSeitePanel.Children.Add(ctl)
            actY += dy

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Y-Position hinzufügen
    ''' </summary>
    ''' <param name="dy"></param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Sub insertOffset(ByVal dy As Double)
        ' No page break is checked here. The next insertZeile breaks if the offset pushed actY
        ' past actYMax.
        actY += dy
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' schließt die Seite ab...
    ''' </summary>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Public Sub seiteAbschließen()
        Try
            ' Pages outside the von/bis range are still numbered but are not added to the
            ' document; their canvas is simply replaced.
            If actPrintPara.actAlleSeiten OrElse
            (actPrintPara.actVonSeite <= actSeitenNr And actPrintPara.actBisSeite >= actSeitenNr) Then
                insertSeitenfuss()

                'Als neue Seite aufnehmen
                Dim FPage As New FixedPage
                ' The page size is the printable area plus all four margins. Canvas
                ' coordinates start at the margins, so they are positions on the whole sheet.
                FPage.Height = actPrintPara.actDruckDy + actPrintPara.actTopMargin + actPrintPara.actBottomMargin
                FPage.Width = actPrintPara.actDruckDx + actPrintPara.actLeftMargin + actPrintPara.actRightMargin
                FPage.Children.Add(actSeitePanel)

                Dim pCont As New PageContent
                ' The FixedPage is attached to its PageContent through IAddChild before the
                ' PageContent is appended to the document.
                DirectCast(pCont, IAddChild).AddChild(FPage)
                actDoku.Pages.Add(pCont)
            End If

            ' Every closed page is counted, printed or not, so the numbering and the range
            ' test follow the logical page.
            actSeitenNr += 1

            'Koordinaten und  neues Kopf-/Seitenpanel aufsetzen
            actY = actPrintPara.actTopMargin
            actKopfEinfügen = True

            ' Each page starts on a fresh canvas. The previous one now belongs to its
            ' FixedPage or is dropped.
            actSeitePanel = New Canvas
            actSeitePanel.HorizontalAlignment = HorizontalAlignment.Left
            actSeitePanel.VerticalAlignment = VerticalAlignment.Top

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Druckt ein Document
    ''' </summary>
    ''' <param name="info"></param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Sub print(ByVal info As String)
        ' Only pages already closed by seiteAbschließen are in actDoku. Rows still on the open
        ' canvas are not printed.
        Dim druckDialog = New PrintDialog()
        Try

            ' Prints straight to the configured queue without showing the dialog; info becomes
            ' the job description.
            druckDialog.PrintTicket = actPrintPara.actDruckTicket
            Using druckQueue As New Printing.PrintQueue(actPrintPara.actHostingPrintServer, actPrintPara.actPrintQueueName)
                druckDialog.PrintQueue = druckQueue
                druckDialog.PrintDocument(actDoku.DocumentPaginator, info)
            End Using

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------
    ''' <summary>
    ''' gibt die Nutzbare Anzahl der Pixel in Y-Richtung zurück...
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------------------------
    Function getContentDy() As Double
        Dim erg As Double = 0
        Try
            ' This is the usable height between the top margin and the footer strip, less one
            ' info line (scaled by the zoom) when actInfo is set. Example: actYMax 1020, top
            ' margin 50 and scaled line height 20 give 950. If an error occurs, 0 is returned.
            erg = actYMax - actPrintPara.actTopMargin
            If actInfo <> "" Then
                erg -= actStyleSet.actHöhe * actZoom
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

End Class
