' Captures the choices made in a WPF PrintDialog into public fields, so printing code can use them
' after the dialog is gone: the hosting print server, queue name, ticket, page range, margins and
' printable size. Margins come from getDruckRänder, which reads them from the options and falls
' back to the imageable area.
Imports System.Data.OleDb
Imports dalteVio.ModulDatentypen
Imports dalteVio.ModulSonstiges1
Imports dalteVio.ModulSonstiges2
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSonstiges
Imports elteTra.ModulSystem
Imports elteTra.ModulTexte
Imports System
Imports System.Net.Mail
Imports System.Printing
Imports System.Windows.Controls
Public Class ClassPrintPara
    Public actHostingPrintServer As PrintServer
    Public actPrintQueueName As String
    Public actDruckTicket As PrintTicket

    Public actAlleSeiten As Boolean
    Public actVonSeite As Integer
    Public actBisSeite As Integer

    Public actLeftMargin As Double
    Public actRightMargin As Double
    Public actTopMargin As Double
    Public actBottomMargin As Double

    Public actDruckDx As Double
    Public actDruckDy As Double

    Sub New(pDialog As PrintDialog)
        Try
            Me.actHostingPrintServer = pDialog.PrintQueue.HostingPrintServer
            Me.actPrintQueueName = pDialog.PrintQueue.Name
            Dim Capabilities As PrintCapabilities = pDialog.PrintQueue.GetPrintCapabilities(pDialog.PrintTicket)

            Me.actDruckTicket = pDialog.PrintTicket
            Me.actAlleSeiten = (pDialog.PageRangeSelection = PageRangeSelection.AllPages)
            Me.actVonSeite = pDialog.PageRange.PageFrom
            Me.actBisSeite = pDialog.PageRange.PageTo

            With Capabilities
                ' The autoZoom result is written into a literal and discarded, so only the four
                ' margins are kept.
                Getdruckränder(Capabilities, False, Me.actLeftMargin, Me.actRightMargin, Me.actTopMargin, Me.actBottomMargin)

                ' Printable size is the oriented page minus both margins, e.g. 800 wide with 40
                ' left and 40 right gives 720. If the queue reports no size, .Value throws and the
                ' catch leaves these fields at 0.
                Me.actDruckDx = .OrientedPageMediaWidth.Value - Me.actLeftMargin - Me.actRightMargin
                Me.actDruckDy = .OrientedPageMediaHeight.Value - Me.actTopMargin - Me.actBottomMargin
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
