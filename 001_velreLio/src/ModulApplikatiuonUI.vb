' Reads the WPF style file path from the local option System/StyleFileWPF, defaulting to
' defaultWPF.sty in the data folder's Styles subfolder, and returns an empty string on error.
Imports elteTra

Public Module ModulApplikatiuonUI


    Function getStyleDateiServer(ByVal applikation As dalteVio.ClassApplikation) As String
        Dim defaultStyleDatei As String

        getStyleDateiServer = ""
        Try
            defaultStyleDatei = applikation.actDatenordnerPfad.actPfad & "\Styles\defaultWPF.sty"
            getStyleDateiServer = nzStr(applikation.getLokalOption("System", "StyleFileWPF", dbFeldTyp.typText, defaultStyleDatei, False))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
