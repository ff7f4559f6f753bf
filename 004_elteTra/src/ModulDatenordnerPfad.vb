' Defines the folder types used by ClassDatenOrdnerPfad, plus helpers to load an entry from a file
' and to derive a demo folder path.
Option Compare Text
Public Module ModulDatenordnerPfad
#Region "Datenordner löschen"
    ''' <summary>
    ''' These numbers are stored as DatenordnerTyp and passed on in start options, so existing
    ''' values must not be renumbered.
    ''' </summary>
    Public Enum typDatenordnerpfad
        unbekannt = 0
        datenpfadLokal = 1
        vollversionRemote = 2
        demoRemote = 3
        lokalerAnLokalenOrdner = 4
        lokalerOrdnerChangeTimeConvert = 5
    End Enum
#End Region
#Region "Besorgen der Demoversionsordner"
    ''' <summary>
    ''' Returns Nothing for an empty file or on error. Otherwise it reads section Zugangsdaten with
    ''' passwords unconverted, matching saveDatenordnerPfad.
    ''' </summary>
    Public Function loadDatenordnerPfad(ByVal datei As String) As ClassDatenOrdnerPfad ' dient auch für einen Import
        loadDatenordnerPfad = Nothing
        Try
            Dim text As String = ModulDatei.loadText(datei, True) 'Demoversion-Relevant
            If text <> "" Then
                Dim para As New ClassParameter(text, "")
                loadDatenordnerPfad = New ClassDatenOrdnerPfad
                loadDatenordnerPfad.loadPara(para, "Zugangsdaten", False, True)
            End If
        Catch ex As Exception
            loadDatenordnerPfad = Nothing
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Appends the mail address, passed through checkFileName, to a fixed base folder.
    ''' </summary>
    Public Function getDemoDatenordnerPfad(ByVal mailadresse As String) As String
        getDemoDatenordnerPfad = ""
        Try
            getDemoDatenordnerPfad = "D:\brimeVex Interessenten\Daten_" & ModulDatei.checkFileName(mailadresse)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function
#End Region
End Module
