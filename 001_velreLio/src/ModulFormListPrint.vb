' Prints every record of a recordset as forms. It asks for print parameters and reads two print
' options from the general settings. It then builds a `ClassPrintFormulare` and prints it only if
' `createDokument` reports success. The document is freed in a Finally block, whether creating or
' printing succeeds, fails or is cancelled.
Imports dalteVio
Imports elteTra
Public Module ModulFormListPrint

    Public Sub objektInstanzAlsFormularDrucken(applikationUI As ClassApplikationUI,
                                               objektInstanz As ClassObjektRecordset,
                                               Optional fortschritt As ClassFortschritt = Nothing,
                                               Optional bedingungen As ClassBedingungen = Nothing)
        Try

            ' An empty recordset ends here, before any print dialog appears.
            If objektInstanz.Count = 0 Then Exit Sub

            Dim printPara As ClassPrintPara = getPrintPara(0)
            If printPara Is Nothing Then Exit Sub 'Abbruch durch Anwender

            ' Defaults to 3 forms per page when the option is not set.
            Dim formulareProSeite As Integer = nzInt(actOptionsAllgemein.getOption("Print", "FormulareProSeite", dbFeldTyp.typLong, 3))
            ' Defaults to showing empty fields when the option is not set.
            Dim leereFelderAusblenden As Boolean = CBool(actOptionsAllgemein.getOption("Print", "FormulareLeereFelderAusblenden", dbFeldTyp.typJaNein, False))

            Dim printDok As New ClassPrintFormulare(applikationUI, objektInstanz, printPara)
            Try
                ' A False result, from cancellation or an error, skips printing.
                If printDok.createDokument(formulareProSeite, leereFelderAusblenden, fortschritt, applikationUI.actWindow, bedingungen) Then
                    printDok.print("Formular-Ausdruck")
                End If
            Finally
                ' Runs even when printing throws, so the created forms are always released.
                printDok.free()
            End Try

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Module
