' Selection list whose entries are read straight from one table of the program database. The
' constructor fixes the table, the fields, an optional DISTINCT and the sort. getListeEx builds
' the column list from these and passes it, with the selection, to loadRecords. The base
' constructor gets caching switched off and no last-use field, so every getListe call queries the
' table again.
Option Compare Text

Public Class ClassAuswahllisteSystem
    Inherits ClassAuswahllisteBasis
    ''' <summary>
    '''Tabelle, aus der die Werte geladen werden
    ''' </summary>
    ''' <remarks></remarks>
    Public actTabelle As String
    ''' <summary>
    ''' gibt an, ob die Liste distinct = eindeutig geladen werden soll
    ''' </summary>
    ''' <remarks></remarks>
    Public actDistinctSelection As Boolean

    Public Sub New(ByVal masken As ClassMasken,
                   ByVal tabelle As String,
                   ByVal datentyp As dbFeldTyp,
                   ByVal infoFeld As String,
                   Optional ByVal codeFeld As String = "",
                   Optional ByVal distinctSelection As Boolean = False,
                   Optional ByVal sortierung As String = "",
                   Optional ByVal selektion As String = "")
        MyBase.New(masken, datentyp, _
                   infoFeld, _
                   codeFeld, _
                   "",
                   selektion,
                   sortierung,
                   False)

        Me.actTabelle = tabelle
        Me.actDistinctSelection = distinctSelection
    End Sub

    Public Overrides Function getListeEx(ByVal selektion As String) As ClassDbRecordList
        Dim ret As ClassDbRecordList = Nothing
        Dim selectFelder As String = ""

        Try

            ' The column list is the info field, then the code field if there is one, with
            ' DISTINCT in front when requested. For example, "text" and "code" with distinct give
            ' "DISTINCT text, code".
            selectFelder = Me.actInfoFeld

            If Me.actCodeFeld <> "" Then
                selectFelder = selectFelder & ", " & Me.actCodeFeld
            End If

            If Me.actDistinctSelection Then
                selectFelder = "DISTINCT " & selectFelder
            End If

            Dim sortierFeld As String
            ' Without an explicit sort, the list is ordered by its info field.
            If actSortierung = "" Then
                sortierFeld = Me.actInfoFeld
            Else
                sortierFeld = actSortierung
            End If

            ' Uses the selection argument rather than reading actSelektion itself. On an
            ' exception, Nothing is returned.
            ret = actProgrammDatenbank.actPrgDbInterface.loadRecords(Me.actTabelle, _
                                                                       selektion, _
                                                                       selectFelder, _
                                                                       sortierFeld, _
                                                                       0)

        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function
End Class
