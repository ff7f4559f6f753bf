' Shows the encodings of one field mapping as a two-column table: the source encoding is read-only
' and the target encoding can be edited. The constructor stores the mapping and then builds two
' formatting entries, keyed by their bound names, in actFormatierungen. update builds columns from
' these entries when asked, then recreates one row per encoding the mapping returns. Rows look up
' their formatting by the keys "quellKodierung" and "zielKodierung", so those keys and the names
' here must stay in step. Errors go to showError and are not rethrown.
Option Compare Text
Imports elteTra

Public Class ClassTabelleKodierung
    Inherits ClassTabelle
    Public actFeldzuordnung As ClassFeldZuordnung
    Public actFormatierungen As New Collection

    Public Sub New(ByVal info As String, ByVal applikationUI As ClassApplikationUI, ByVal feldZuordnung As ClassFeldZuordnung, Optional ByVal inclMarke As Boolean = False, Optional ByVal inclZeilenNr As Boolean = False)

        MyBase.New(info, applikationUI, False, inclZeilenNr, "", 0, inclMarke, 0, False, Windows.HorizontalAlignment.Left)

        Try
            actFeldzuordnung = feldZuordnung
            ' initFormatierungen reads actFeldzuordnung, so the mapping must be assigned first.
            initFormatierungen()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub initFormatierungen()
        Try

            Dim ts As ClassTextStyle = actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)
            Dim tf As ClassTextelementFormatierung

            tf = New ClassTextelementFormatierung(actApplikationUI, ts, ModulDatentypen.dbFeldTyp.typText)
            tf.actGebundenAn = "quellKodierung"
            tf.actBezeichnung = "Quell-Kodierung"
            tf.actSchreibschutz = True
            ' The Collection key is the bound name, so adding the same key twice would throw.
            actFormatierungen.Add(tf, tf.actGebundenAn, Nothing, Nothing)

            ' The target formatting uses the mapping's target definition and property instead of
            ' the fixed data-field style used for the source.
            tf = New ClassTextelementFormatierung(actApplikationUI, actFeldzuordnung.actZielDefinition, actFeldzuordnung.actZielEigenschaft)
            tf.actGebundenAn = "zielKodierung"
            tf.actBezeichnung = "Ziel-Kodierung"
            tf.actSchreibschutz = False
            actFormatierungen.Add(tf, tf.actGebundenAn, Nothing, Nothing)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Function findFormatierung(ByVal feld As String) As ClassTextelementFormatierung
        Dim f As ClassTextelementFormatierung = Nothing

        Try

            ' Linear scan of the collection. Under Option Compare Text the match ignores case. The
            ' result is Nothing when no entry matches or an error occurs, so callers must handle
            ' Nothing.
            For Each x As ClassTextelementFormatierung In actFormatierungen
                If x.actGebundenAn = feld Then
                    f = x
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
        Return f
    End Function
    ''' <summary>
    ''' Columns are rebuilt only when inklSpalten is set; rows are rebuilt on every call.
    ''' </summary>
    Public Sub update(ByVal inklSpalten As Boolean)

        Try
            If inklSpalten Then
                insertColumns()
            End If
            ' Old rows are removed before new ones are added, so repeated calls do not duplicate
            ' rows.
            deleteZeilen()
            insertZeilen()
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub insertColumns()
        Dim actColumn As ClassTabellenColumn
        Dim tf As ClassTextelementFormatierung
        Try
            resetColumns()

            For Each tf In actFormatierungen
                ' Columns follow the order in which entries were added to actFormatierungen, which
                ' gives the source column first and the target column second.
                actColumn = New ClassTabellenColumn(Me, tf.actBezeichnung, actApplikationUI.actStyleset.actBreiteDatenfeld, True, ModulDatentypen.dbFeldTyp.typText, False, "")
                addColumn(actColumn, Nothing)
            Next

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub insertZeilen()
        Dim actKodierung As ClassKodierung
        Dim kodierungen As Collection
        Dim tabZ As ClassTabellenZeileKodierung
        Try
            kodierungen = actFeldzuordnung.getKodierungen
            For Each actKodierung In kodierungen
                tabZ = New ClassTabellenZeileKodierung(Me, actKodierung)
                addZeile(tabZ, Nothing)
            Next
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
End Class
