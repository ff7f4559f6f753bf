' Row of the Outlook table that stores only an entry ID and fetches the item through the table's
' ClassOutlook each time OutlookItem is read. On eventCreate it builds one cell per column: input
' columns get their own formatting and a default from the table's actStandardWerte, and other
' columns get the item's value for the bound field. It then reports itself through the table's
' raiseZeileCreated. getValuex, setValuex and getObjektRecord find cells by bound field name
' through getZelleGebundenAn, and text comparisons are case-insensitive.
Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class ClassTabellenZeileOutlook
    Inherits ClassTabellenZeile

    Dim actOutlookEntryID As String
    '
    ' -----------------------------------------------------------------------
    ' constructor
    ' -----------------------------------------------------------------------
    Public Sub New(ByVal tabelle As ClassTabelleOutlook, entryID As String)
        MyBase.New(tabelle, "", False, True, "")
        Try

            actOutlookEntryID = entryID

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    '
    ' --------------------------------------------------------------------
    '
    ' --------------------------------------------------------------------
    Public ReadOnly Property OutlookItem As Object
        Get
            ' Each read does a new lookup by entry ID; errors are reported and give Nothing.
            OutlookItem = Nothing
            Try

                OutlookItem = CType(actTabelle, ClassTabelleOutlook).actOutlook.getItemFromID(actOutlookEntryID)

            Catch ex As Exception
                showError(ex, 0, "")
            End Try
        End Get
    End Property

    Public ReadOnly Property entryID As String
        Get
            Return actOutlookEntryID
        End Get
    End Property
    '
    ' --------------------------------------------------------------------
    ' Properties package allgemein
    ' --------------------------------------------------------------------
    Private Sub ClassTabellenZeileOutlook_eventCreate() Handles MyBase.eventCreate
        Try

            Dim tabelle As ClassTabelleOutlook = actTabelle
            Dim textstyle As ClassTextStyle = getTextStyle()

            ' The item is fetched once here and reused for every column, rather than reading
            ' OutlookItem again for each cell.
            Dim itemObj As Object = Me.OutlookItem
            For Each spalte As ClassTabellenColumnOutlook In tabelle.actColumns
                Dim formatierung As ClassTextelementFormatierung = spalte.actFormatierung
                Dim wert As Object

                If spalte.actIsUserValue Then

                    ' An input cell gets its own formatting object built from the column's, plus a
                    ' selection list definition from getNeueAuswahllisteDef, instead of sharing
                    ' the column's.
                    formatierung = New ClassTextelementFormatierung(formatierung)
                    If Not formatierung.actAuswahllisteDef Is Nothing Then formatierung.actAuswahllisteDef = getNeueAuswahllisteDef(formatierung.actAuswahllisteDef)

                    ' Defaults are looked up by key, which is the bound field name. Without table
                    ' defaults, or without that key, the cell starts with Nothing.
                    If Not tabelle.actStandardWerte Is Nothing _
                    AndAlso tabelle.actStandardWerte.Contains(formatierung.actGebundenAn) Then
                        wert = tabelle.actStandardWerte(formatierung.actGebundenAn)
                    Else
                        wert = Nothing
                    End If

                Else

                    wert = getOutlookValue(itemObj, formatierung.actGebundenAn)

                    '(hier könnte wer noch bewertungen vornehmen wie z.B. currency.-Formate, Datum mit Konstanten etc.)
                End If

                Dim zelle As ClassTabellenZelle = New ClassTabellenZelle(Me, spalte.actSpaltenNr, formatierung, Nothing, wert, "")
                ' Every cell of the row gets the row's text style from getTextStyle.
                addZelle(zelle, textstyle, 1, Nothing)
            Next

            ' Reported only after every cell exists, so zeileCreated handlers can already read and
            ' set cell values.
            CType(actTabelle, ClassTabelleOutlook).raiseZeileCreated(Me)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when no cell is bound to the name; setValuex below likewise does nothing in
    ''' that case.
    ''' </summary>
    Public Function getValuex(gebundenAn As String) As Object
        getValuex = Nothing
        Try

            Dim zelle As ClassTabellenZelle = getZelleGebundenAn(gebundenAn)
            If zelle Is Nothing Then Exit Function
            Return zelle.getValueX()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Public Sub setValuex(gebundenAn As String, wert As Object)
        Try

            Dim zelle As ClassTabellenZelle = getZelleGebundenAn(gebundenAn)
            If zelle Is Nothing Then Exit Sub
            Call zelle.setValueX(wert)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
    Public Function getZelleGebundenAn(ByVal gebundenAn As String) As ClassTabellenZelle
        getZelleGebundenAn = Nothing
        Try

            ' Cells are read by 1-based position, and empty positions are skipped. The first cell
            ' whose bound name matches, case-insensitively, is returned.
            For i As Integer = 1 To actZellenx.Count
                Dim zelle As ClassTabellenZelle = getZelle(i)
                If zelle Is Nothing Then Continue For
                If zelle.actFormatierung.actGebundenAn = gebundenAn Then Return zelle
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    '
    ' --------------------------------------------------------------
    ' Funktion zum Abrufen des FULL object record bei einem feld,
    ' das eine auswahlliste daran gebunden hat.
    ' --------------------------------------------------------------
    Public Function getObjektRecord(gebundenAn As String) As ClassObjektRecord
        getObjektRecord = Nothing
        Try

            Dim zelle As ClassTabellenZelle = getZelleGebundenAn(gebundenAn)
            If zelle Is Nothing Then Exit Function

            ' Only cells whose selection list has a non-empty actIDObjekt are looked up. For
            ' those, the cell's control is cast to ClassObjektComboBox and its record is returned.
            If zelle.actFormatierung.actAuswahllisteDef Is Nothing Then Exit Function
            If zelle.actFormatierung.actAuswahllisteDef.actIDObjekt = "" Then Exit Function

            Return CType(zelle.getControl(), ClassObjektComboBox).getRecord()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Class
