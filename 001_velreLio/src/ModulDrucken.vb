' Prints a WPF element on a single page and reads the print margins from the options.
' dokumentDrucken picks an orientation, gets the margins from getDruckRänder, and may shrink the
' element to fit the printable area. It then shows the print dialog, temporarily repositions and
' scales the element, prints it with PrintVisual and restores its layout. The scale is applied as
' a LayoutTransform, so the ticket's own scaling is reset to 100 to avoid scaling twice.
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Windows.Markup
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports elteTra.ModulDatentypen
Imports dalteVio.ModulIcons
Imports System.Printing
Imports dalteVio.ModulSonstiges1
Imports dalteVio.ModulSonstiges2
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSonstiges
Imports elteTra.ModulSystem


Public Module ModulDrucken
    Public Sub dokumentDrucken(ctl As FrameworkElement)
        Dim pd As New PrintDialog()

        Try
            If ctl Is Nothing Then Exit Sub
            pd.UserPageRangeEnabled = True
            pd.PageRangeSelection = PageRangeSelection.AllPages

            ' Compares the element's rendered width with the default ticket's paper width. If the
            ' ticket reports no width, the comparison is not True and Landscape is chosen.
            If ctl.ActualWidth <= pd.PrintTicket.PageMediaSize.Width Then
                pd.PrintTicket.PageOrientation = PageOrientation.Portrait
            Else
                pd.PrintTicket.PageOrientation = PageOrientation.Landscape
            End If

            Dim cap As System.Printing.PrintCapabilities = pd.PrintQueue.GetPrintCapabilities(pd.PrintTicket)

            Dim sHVerh = ctl.ActualWidth / ctl.ActualHeight

            Dim cntAutoZoom As Boolean
            Dim cntLeftMargin As Double, cntRightMargin As Double, cntTopMargin As Double, cntBottomMargin As Double
            Getdruckränder(cap, cntAutoZoom, cntLeftMargin, cntRightMargin, cntTopMargin, cntBottomMargin)

            Dim cntDruckDx As Double = cap.OrientedPageMediaWidth - cntLeftMargin - cntRightMargin
            Dim cntDruckDy As Double = cap.OrientedPageMediaHeight - cntTopMargin - cntBottomMargin

            Dim scaleProzent As Integer = 100
            ' Auto zoom only shrinks, and only when the element is larger than the printable area.
            ' An element relatively taller than the page is fitted by height, e.g. 500x1500 in a
            ' 700x1000 area gives Math.Floor(66.67) = 66.
            If cntAutoZoom And (ctl.ActualWidth > cntDruckDx Or ctl.ActualHeight > cntDruckDy) Then
                If sHVerh < cntDruckDx / cntDruckDy Then
                    scaleProzent = CInt(Math.Floor(cntDruckDy / ctl.ActualHeight * 100))
                Else
                    scaleProzent = CInt(Math.Floor(cntDruckDx / ctl.ActualWidth * 100))
                End If

                ' Stored in the ticket, so the dialog opens with the computed scale and the user
                ' can change it.
                pd.PrintTicket.PageScalingFactor = scaleProzent
            End If

            Dim drucken As Boolean? = pd.ShowDialog()
            If drucken <> True Then
                Exit Sub
            End If

            ' Capabilities are refreshed for the printer and ticket the user chose, but the
            ' margins computed before the dialog are still the ones used.
            cap = pd.PrintQueue.GetPrintCapabilities(pd.PrintTicket)

            ' These layout properties are saved so the Finally block can restore the element
            ' exactly as it was.
            Dim aufrufMarginAlt As Thickness = ctl.Margin
            Dim aufrufLayoutTransform As Transform = ctl.LayoutTransform
            Dim aufrufWidth As Double = ctl.Width
            Dim aufrufHeight As Double = ctl.Height
            Dim aufrufHorizontalAlignment As HorizontalAlignment = ctl.HorizontalAlignment
            Dim aufrufVerticalAlignment As VerticalAlignment = ctl.VerticalAlignment

            ' Pins the element to the top-left margin at its current rendered size, so alignment
            ' and the transform do not reflow it while it is printed.
            ctl.Margin = New Thickness(cntLeftMargin, cntTopMargin, 0, 0)
            ctl.Width = ctl.ActualWidth
            ctl.Height = ctl.ActualHeight
            ctl.HorizontalAlignment = HorizontalAlignment.Left
            ctl.VerticalAlignment = VerticalAlignment.Top

            ' The ticket scale, e.g. 66, becomes a factor of 0.66 on the element. The ticket is
            ' then reset to 100 so the printer does not shrink the output a second time.
            Dim factor As Double
            If pd.PrintTicket.PageScalingFactor Is Nothing Then
                factor = scaleProzent / 100
            Else
                factor = CDbl(pd.PrintTicket.PageScalingFactor) / 100
                pd.PrintTicket.PageScalingFactor = 100
            End If

            ctl.LayoutTransform = New ScaleTransform(factor, factor)
            ' Forces a layout pass so PrintVisual sees the new position and scale.
            ctl.UpdateLayout()
            Dim beschriftung = prgTitle & " - Ausdruck"

            ' Finally restores the element even when PrintVisual throws; the outer Catch then
            ' reports the error.
            Try
                pd.PrintVisual(ctl, beschriftung)
            Finally
                ctl.Margin = aufrufMarginAlt
                ctl.LayoutTransform = aufrufLayoutTransform
                ctl.Width = aufrufWidth
                ctl.Height = aufrufHeight
                ctl.HorizontalAlignment = aufrufHorizontalAlignment
                ctl.VerticalAlignment = aufrufVerticalAlignment
            End Try
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reads autoZoom (default True) and four margins (default 1, converted with cmToPixel) from
    ''' the "Print" options section. A margin of 0 falls back to the imageable area's origin offset:
    ''' the width offset for left and right, the height offset for top and bottom. If a read fails,
    ''' the values set before the failure are kept.
    ''' </summary>
    Public Sub getDruckRänder(capabilities As PrintCapabilities, ByRef autoZoom As Boolean, ByRef leftMargin As Double, ByRef rightMargin As Double, ByRef topMargin As Double, ByRef bottomMargin As Double)
        Dim sStr As String = "Print"
        Dim o As Object

        Try
            o = actOptionsAllgemein.getOption(sStr, "AutoZoom", dbFeldTyp.typJaNein, True)
            autoZoom = CBool(o)

            o = actOptionsAllgemein.getOption(sStr, "LeftMargin", dbFeldTyp.typDezimalzahl, 1)
            leftMargin = cmToPixel(CDbl(o))

            o = actOptionsAllgemein.getOption(sStr, "RightMargin", dbFeldTyp.typDezimalzahl, 1)
            rightMargin = cmToPixel(CDbl(o))

            o = actOptionsAllgemein.getOption(sStr, "TopMargin", dbFeldTyp.typDezimalzahl, 1)
            topMargin = cmToPixel(CDbl(o))

            o = actOptionsAllgemein.getOption(sStr, "BottomMargin", dbFeldTyp.typDezimalzahl, 1)
            bottomMargin = cmToPixel(CDbl(o))

            Dim printarea As PageImageableArea = capabilities.PageImageableArea

            If leftMargin = 0 Then leftMargin = printarea.OriginWidth
            If rightMargin = 0 Then rightMargin = printarea.OriginWidth
            If topMargin = 0 Then topMargin = printarea.OriginHeight
            If bottomMargin = 0 Then bottomMargin = printarea.OriginHeight

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Module
