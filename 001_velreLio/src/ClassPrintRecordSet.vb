' Builds a fixed print document listing the records of an object recordset. The constructor stores
' the layout parameters and gives the base class a title of the form "info vom <current short
' date>". create hands all row output to ModulPrintRecordSet.insertZeilenInDokument and then
' closes the last page. The header handler rebuilds the column-header strip whenever the base
' raises createKopf, using the same column widths, selection, grouping field and zoom, so the
' headers line up with the rows.
Imports dalteVio
Imports elteTra
Imports System.Windows
Imports System.Windows.Controls

Public Class ClassPrintRecordSet
    Inherits ClassFixedDokument

    Private actApplikation As ClassApplikation
    Private actNrDx As Double ' ist die Breite der Spalte "Nr."
    ''' <summary>
    ''' Column widths whose Count also sets how many 2-unit gaps the header width includes.
    ''' </summary>
    Private actSpaltenBreiten As Collection
    Private actSelektion As ClassBedingungen
    Private actGruppenFeld As String
    Private actObjektInstanz As ClassObjektRecordset

    Public Sub New(ByVal styleset As ClassStyleSet, ByVal objektInstanz As ClassObjektRecordset, ByVal printPara As ClassPrintPara, ByVal nrDx As Double, ByVal spaltenBreiten As Collection, ByVal info As String, ByVal selektion As ClassBedingungen, ByVal gruppenFeld As String, ByVal zoom As Double)

        MyBase.New(info & " vom " & Today.ToShortDateString, printPara, styleset, zoom)

        Try

            ' actStyleSet, actPrintPara and actZoom are not declared in this class; they are the
            ' ones handed to the row insertion and header code.
            actStyleSet = styleset

            actApplikation = objektInstanz.actApplikation

            actNrDx = nrDx
            actSpaltenBreiten = spaltenBreiten
            actObjektInstanz = objektInstanz
            actSelektion = selektion
            actGruppenFeld = gruppenFeld

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the rows were inserted and the page was closed. If insertion returns
    ''' False, the method exits early, the last page is not closed, and False is returned; an
    ''' exception also gives False.
    ''' </summary>
    Public Function create(ByVal fortschritt As ClassFortschritt) As Boolean

        Dim create_Error As Boolean = False

        Try

            If Not ModulPrintRecordSet.insertZeilenInDokument(Me, actNrDx, actSpaltenBreiten, actObjektInstanz, actSelektion, actGruppenFeld, actStyleSet, actPrintPara, fortschritt, actZoom) Then Return create_Error
            Call seiteAbschließen()
            create_Error = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return create_Error

    End Function

    Private Sub ClassPrintRecordSet_insertKopf(ByRef ctl As System.Windows.FrameworkElement) Handles Me.createKopf

        ' Gap placed after the number column and counted once per data column in the header width.
        Const schieberasterAbstand As Double = 2

        Try

            Dim textStyle As ClassTextStyle
            Dim kopfhöhe As Double
            Dim nrKopf As ClassLabel
            Dim kopf_SP As New StackPanel
            Dim nr As Integer

            kopfhöhe = actStyleSet.actHöhe * actZoom

            ' Example: getBreite gives 300, actNrDx is 30, there are 5 columns and zoom is 1.5.
            ' The width is (300 + 30 + 2 × 5) × 1.5 = 510.
            kopf_SP.Width = (ModulPrintRecordSet.getBreite(actSpaltenBreiten) + actNrDx + schieberasterAbstand * actSpaltenBreiten.Count) * actZoom
            kopf_SP.Height = kopfhöhe
            kopf_SP.Orientation = Orientation.Horizontal

            textStyle = actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift)

            ' The "Nr." heading appears only when a positive number-column width was given. Its
            ' width, font size and right gap are all scaled by the zoom.
            If actNrDx > 0 Then
                textStyle = actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift)
                nrKopf = New ClassLabel("Nr.", HorizontalAlignment.Center, textStyle, Nothing)
                nrKopf.Width = actNrDx * actZoom
                nrKopf.Height = kopfhöhe
                nrKopf.FontSize *= actZoom
                nrKopf.Margin = New Thickness(0, 0, schieberasterAbstand * actZoom, 0)
                kopf_SP.Children.Add(nrKopf)
            End If

            nr = 1
            ' The column-heading style chosen above is also used for the data column headings, and
            ' counting starts at 1.
            ModulPrintRecordSet.insertColumControls(actApplikation, actStyleSet, kopf_SP, textStyle, actObjektInstanz.actDef, actSelektion, actGruppenFeld, "", actSpaltenBreiten, nr, actZoom)
            ' The panel is returned through the ByRef parameter. If an exception occurs earlier,
            ' ctl keeps the value the caller passed in.
            ctl = kopf_SP

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Sub

End Class
