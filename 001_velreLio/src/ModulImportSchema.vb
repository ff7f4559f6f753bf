' Creates and loads import schemas, and lets the user pick the source table to import from. The
' constants name the columns of a mapping row and are shared with the mapping editor. A new schema
' is loaded with an empty file path, while an existing one comes from a file the user picks in the
' data folder's "Import-Schemen" subfolder. Each function returns Nothing or False when the user
' cancels or an error occurs.
Option Compare Text
Imports System.Windows
Imports dalteVio
Imports elteTra

Public Module ModulImportSchema
    Public Const quellFeld As String = "sourceField"
    Public Const typFeld As String = "type"
    Public Const objektFeld As String = "IDDestObject"
    Public Const eigenschaftFeld As String = "destPropertyBoundOn"
    Public Const abgleichFeld As String = "searchField"
    Public Const zielWertFeld As String = "destValue"
    Public Const infoFeld As String = "info"

    Public Const kodierungInfo As String = "ACHTUNG! Evtl. Kodierung anlegen!"

    ''' <summary>
    ''' Module name passed to existiertModul; when it is absent, imports are limited to address
    ''' data.
    ''' </summary>
    Public Const actLizenzfeld As String = "ImportExt"

    Public Function neuesImportSchemaAnlegen(ByVal frm As Window, ByVal tempApplikation As ClassApplikation,
                ByVal nurAdressdaten As Boolean, ByVal sqlDb As Boolean, Optional ByVal dateiFilter As String = "",
                Optional ByVal nurIDZielObjekt As String = "",
                Optional ByVal nichtErlaubteEigenschaften As Collection = Nothing) As ClassImportSchema
        Dim tempImportSchema As New ClassImportSchema

        ' Stays Nothing unless every step below succeeds.
        neuesImportSchemaAnlegen = Nothing

        Try
            tempImportSchema = New ClassImportSchema

            ' An empty file path makes load build a new schema instead of reading a saved one.
            If Not tempImportSchema.load(frm, tempApplikation, "", True, nurAdressdaten, sqlDb, dateiFilter,
                                         nurIDZielObjekt, nichtErlaubteEigenschaften) Then Exit Function
            ' A schema that was loaded but has no database attached is not returned.
            If tempImportSchema.actDb Is Nothing Then Exit Function

            neuesImportSchemaAnlegen = tempImportSchema
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Function importSchemaLaden(ByVal frm As Window, ByVal applikationUI As ClassApplikationUI,
            Optional ByVal nurIDZielObjekt As String = "",
            Optional ByVal nichtErlaubteEigenschaften As Collection = Nothing) As ClassImportSchema
        Dim tempImportSchema As New ClassImportSchema
        Dim pfad As String
        Dim datei As String
        Dim nurAdressdaten As Boolean = False

        importSchemaLaden = Nothing

        Try
            ' The folder is created when missing, so the file dialog always opens in an existing
            ' directory.
            pfad = applikationUI.actApplikation.actDatenordnerPfad.actPfad & "\Import-Schemen"
            If Not applikationUI.actApplikation.existOrdnerServer(pfad) Then
                applikationUI.actApplikation.createOrdnerServer(pfad, True)
            End If

            datei = DateiAuswahlEx(applikationUI, False, "Schema-Datei auswählen", pfad, "",
                                   "Zuordnungs-Dateien (*.abz)|*.abz", 0)
            ' An empty name means the dialog was cancelled.
            If datei = "" Then Exit Function

            ' A caller that fixes the target object keeps nurAdressdaten False. Otherwise the
            ' address-only restriction applies exactly when the ImportExt module is missing.
            If nurIDZielObjekt = "" Then nurAdressdaten = Not applikationUI.actApplikation.existiertModul(actLizenzfeld)

            ' Saved schemas are always loaded with sqlDb False and without a file filter.
            If Not tempImportSchema.load(frm, applikationUI.actApplikation, datei, True, nurAdressdaten, False,
                                         "", nurIDZielObjekt, nichtErlaubteEigenschaften) Then Exit Function

            importSchemaLaden = tempImportSchema
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function

    Public Function getImportTabelle(ByVal vaterForm As Window, ByVal db As ClassDatenbank, ByRef tabelle As String, ByRef excelÜberschrift As Boolean,
            ByVal hilfeDAtei As String, Optional ByVal treiberTyp As oleTyp = oleTyp.oleAccess) As Boolean
        Dim tempForm As FormularTabelleAuswahl

        getImportTabelle = False

        Try
            ' The Excel header option is offered only when the driver type is oleExcel.
            tempForm = New FormularTabelleAuswahl(db, treiberTyp = oleTyp.oleExcel, excelÜberschrift, tabelle, hilfeDAtei)
            Call openForm(tempForm, vaterForm)

            ' An empty table after the form closes counts as a cancel: tabelle and
            ' excelÜberschrift keep the caller's values and the result stays False.
            If tempForm.actTabelle = "" Then Exit Function

            tabelle = tempForm.actTabelle
            excelÜberschrift = tempForm.actÜberschriftInErsterZeile

            getImportTabelle = True
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Function
End Module
