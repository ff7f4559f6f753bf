' Captures one column's definition from a column-metadata record of a source database and renders
' it as the column clause of a table definition. The constructor reads the name, precision, type
' code and nullability from the record and resolves the type text through getSQLTypName. It also
' fetches any default constraint from dbVon. getSqlString then only concatenates these stored
' values, so the record and the database are needed at construction alone.
Option Compare Text
Imports elteTra
Public Class ClassSpalteStrukturUpdate

    'Eigenschaften
    Public actName As String
    Public actNeuAnlegen As Boolean
    Dim actTyp As String
    Dim actFeldlänge As Integer
    Dim actNULLErlaubt As Boolean
    Dim actDefaultConstraint As String 'z.B. "CONSTRAINT [DF_Leitungen_KeinBegruessungsgeldJN] DEFAULT ((0)) "

#Region "Konstruktor"
    Public Sub New(ByVal dbVon As ClassDatenbank, ByVal record As ClassDbRecord, ByVal neuAnlegen As Boolean)
        Try
            actName = nzStr(record.getValue("name", True))
            actNeuAnlegen = neuAnlegen
            ' The length is read before the type so that getSQLTypName can use it when building
            ' the type text.
            actFeldlänge = nzInt(record.getValue("prec", True))
            actTyp = getSQLTypName(nzInt(record.getValue("xtype", True)), actFeldlänge)
            actNULLErlaubt = nzBool(record.getValue("isnullable", True))
            actDefaultConstraint = getDefaultConstraint(dbVon, record)
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Finds the column's default in sys.default_constraints by the table's object id and the
    ''' column id. Returns an empty string when the lookup fails, finds no row or throws, so the
    ''' column is then emitted without a default.
    ''' </summary>
    Private Function getDefaultConstraint(ByVal dbVon As ClassDatenbank, ByVal record As ClassDbRecord) As String
        Dim recordDefault As ClassDbRecord = Nothing
        getDefaultConstraint = ""
        Try
            Dim whereClause As String = "parent_object_id=" & nzInt(record.getValue("id", True)) & " AND parent_column_id=" & nzStr(record.getValue("colid", True))
            If Not dbVon.loadRecordSel(recordDefault, "sys.default_constraints", whereClause, "*", True, "") Then Exit Function
            If Not recordDefault Is Nothing Then
                getDefaultConstraint = "CONSTRAINT [" & nzStr(recordDefault.getValue("name", True)) & "] DEFAULT " & nzStr(recordDefault.getValue("definition", True))
            End If
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getSqlString() As String
        getSqlString = ""
        Try
            getSqlString = "[" & actName & "] " & actTyp
            ' Only NOT NULL is ever written; a nullable column gets no explicit NULL and relies on
            ' the session's default nullability.
            If actNULLErlaubt = False Then
                getSqlString = getSqlString & " NOT NULL"
            End If
            ' Keeps the source constraint's name and definition. Example: "[Menge] <type> NOT NULL
            ' CONSTRAINT [DF_T_Menge] DEFAULT ((0))".
            If actDefaultConstraint <> "" Then
                getSqlString = getSqlString & " " & actDefaultConstraint
            End If
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function


#End Region

End Class
