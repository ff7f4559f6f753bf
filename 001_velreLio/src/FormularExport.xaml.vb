' Dialog window for choosing an export format plus header and record-selection options. The
' constructor restores the last format and header setting from global user options. The Closed
' handler writes both back whichever way the window closes. OK copies the choices into the public
' fields before closing, so a caller reads actTyp and the option fields once the window has
' closed.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.ComponentModel

Partial Class FormularExport
    Inherits System.Windows.Window


    Private actApplikation As ClassApplikation

    ''' <summary>
    ''' Stays kein when the window closes without OK, because only btnOK_Click assigns it.
    ''' </summary>
    Public actTyp As ModulExport.exportTyp = ModulExport.exportTyp.kein
    Public actOptionÜberschrift As Boolean
    Public actOptionKeineDatensatzAuswahl As Boolean


    Sub New(ByVal applikation As ClassApplikation)

        Try

            ' This call is required by the designer.
            InitializeComponent()

            checkWindowSize(Me, "Export", True)

            actApplikation = applikation

            ' Falls back to "txt" when nothing is stored. Under Option Compare Text the Tag match
            ' ignores case. If no Tag matches, no format radio starts checked.
            Dim defaultFormat As String = CStr(applikation.getGlobalUserOption("Export", "Format", ModulDatentypen.dbFeldTyp.typText, "txt"))
            For Each aRadio As RadioButton In GruppeFormate.Children
                If CStr(aRadio.Tag) = defaultFormat Then
                    aRadio.IsChecked = True
                    Exit For
                End If
            Next

            ' Defaults to True, so headers are on the first time.
            OptionÜberschrift.IsChecked = CBool(applikation.getGlobalUserOption("Export", "WithHeaders", ModulDatentypen.dbFeldTyp.typJaNein, True))


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs after OK, Abbruch or closing the window directly, so format and header choices persist
    ''' even on cancel. The record-selection option is never saved.
    ''' </summary>
    Private Sub FormularExport_Closed(sender As System.Object, e As System.EventArgs) Handles Me.Closed

        Try

            For Each aRadio As RadioButton In GruppeFormate.Children
                If aRadio.IsChecked Then
                    actApplikation.setGlobalUserOption("Export", "Format", ModulDatentypen.dbFeldTyp.typText, CStr(aRadio.Tag))
                    Exit For
                End If
            Next
            actApplikation.setGlobalUserOption("Export", "WithHeaders", ModulDatentypen.dbFeldTyp.typJaNein, OptionÜberschrift.IsChecked)

            checkWindowSize(Me, "Export", False)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click

        Try

            Close()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    Private Sub btnOK_Click() Handles btnOk.Click

        Try

            ' If no format radio is checked, actTyp keeps its previous value.
            If FormatHTML.IsChecked = True Then
                actTyp = ModulExport.exportTyp.HTML
            ElseIf FormatTXT.IsChecked = True Then
                actTyp = ModulExport.exportTyp.txt
            ElseIf FormatXLS.IsChecked = True Then
                actTyp = ModulExport.exportTyp.xls
            ElseIf FormatDOC.IsChecked = True Then
                actTyp = ModulExport.exportTyp.doc
            End If

            actOptionÜberschrift = OptionÜberschrift.IsChecked
            actOptionKeineDatensatzAuswahl = OptionKeineDatensatzAuswahl.IsChecked

            Me.Close()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    Private Sub btnHilfe_Click() Handles btnHilfe.Click

        Try

            openHelp(actApplikation.actApplHilfeDatei, "dataExport")

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


End Class
