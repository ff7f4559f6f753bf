' Builds a printable fixed document from a recordset of records, placing a highlighted header
' label and a form for each record one after another. `createDokument` divides the usable content
' height by the requested number of forms per page, so each label and form pair fills an equal
' share. It must run before printing. A progress object can cancel it midway. Every form it
' creates is kept in `actFormulare` so that `free` can release them after printing.
Imports System.Windows
Imports dalteVio
Imports elteTra
Public Class ClassPrintFormulare
    Inherits ClassFixedDokument
    ''' <summary>
    ''' Held so that each `ClassFormular` built in `createDokument` gets the same application UI
    ''' object.
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Filled by `createDokument` and walked by `free`. It holds only the forms actually inserted,
    ''' so skipped Nothing records leave no entry.
    ''' </summary>
    Private actFormulare As New Collection
    Private actObjektInstanz As ClassObjektRecordset

    '****************************************************************************************************************************
    '****************************************************************************************************************************
    '****************************************************************************************************************************
    Public Sub New(applikationUI As ClassApplikationUI,
                   objektInstanz As ClassObjektRecordset,
                   printPara As ClassPrintPara)

        ' The definition's name becomes the document title, and the style set from the application
        ' UI is passed to the base document.
        MyBase.New(objektInstanz.actDef.actBezeichnung, printPara,
                   applikationUI.actStyleset)

        actApplikationUI = applikationUI
        actObjektInstanz = objektInstanz

    End Sub
    '################################################################################################################################
    'Formblätter in das Procedere einfügen
    Public Function createDokument(formulareProSeite As Integer,
                                   leereFelderAusblenden As Boolean,
                                   fortschritt As ClassFortschritt,
                                   wnd As Windows.Window,
                                   bedingungen As ClassBedingungen) As Boolean
        '************************************************************************************************************************

        Try

            ' The result stays False unless the loop and page completion finish. A cancel through
            ' the progress object or an exception therefore returns False, and the caller then
            ' skips printing.
            createDokument = False

            Dim i As Integer
            Dim rec As ClassObjektRecord
            Dim validatorX As ClassFormular
            Dim lbl As ClassLabel
            Dim hFelder As Double
            Dim dyTotal As Double

            ' Example: with a content height of 900 and 3 forms per page, `hFelder` is 300. With a
            ' label height of 20, each form gets 300 - 20 - 2 = 278.
            dyTotal = getContentDy()
            hFelder = dyTotal / formulareProSeite 'jedes Record benötigt die hFelder samt Prokopf

            ' Records are fetched by 1-based index up to `Count`.
            For i = 1 To actObjektInstanz.Count
                If Not fortschritt Is Nothing Then
                    ' A False result from `update` ends the function at once. The result is still
                    ' False and `seiteAbschließen` is not called.
                    If Not fortschritt.update(i, "Datensatz: " & CStr(i) & "/" & CStr(actObjektInstanz.Count)) Then
                        Exit Function
                    End If
                End If

                rec = actObjektInstanz.getRecord(i)

                'eigentlich sind keine leeren Records möglich
                If Not rec Is Nothing Then
                    ' The label shows the record's short info in the highlighted text style.
                    lbl = New ClassLabel(rec.getKurzinfo, HorizontalAlignment.Left, actStyleSet.getTextStylex(ClassStyleSet.typTextStyles.styleTextHervorgehoben), Nothing)
                    ' The label height is fixed to the style height so that the form height below
                    ' can subtract a known value.
                    lbl.Height = actStyleSet.actHöhe

                    insertZeile(lbl)

                    validatorX = New ClassFormular(actApplikationUI, rec,
                                                   leereFelderAusblenden,
                                                   Nothing, True, False, bedingungen, True, False, Nothing, True, True, True)

                    validatorX.Margin = New Thickness(0, 0, 0, 2) 'durchgehend auf der Zeile auch unten sichtbar:  wie den Label
                    ' The 2 subtracted matches the bottom margin of 2 set just above.
                    validatorX.Height = hFelder - lbl.Height - 2 'ohne die Margins
                    insertZeile(validatorX)

                    ' Remembered so that `free` can release the form after printing.
                    actFormulare.Add(validatorX)
                End If
            Next

            ' Called once, after all records are inserted.
            seiteAbschließen()

            createDokument = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Releases each form created by `createDokument`. An exception from one form is shown and
    ''' stops the release of the rest.
    ''' </summary>
    Public Sub free()
        Try

            Dim validatorX As ClassFormular
            For Each validatorX In actFormulare
                validatorX.free()
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
