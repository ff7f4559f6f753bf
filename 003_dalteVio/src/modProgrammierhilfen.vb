' Holds a helper that checks, through the application's direct database connection, whether a
' table has a given column.
Imports System.Data.SqlClient
Imports elteTra

Public Module ModProgrammierhilfen

#Region "Attribute"
  ''' <summary>
  ''' The application whose database isDbColumn asks.
  ''' </summary>
  Public app As ClassApplikationServer

#End Region

#Region "Properties"

#End Region

#Region "Const"

#End Region

#Region "Funktionen"

  ''' <summary>
  ''' Needs app set first. Single quotes are doubled so the names stay inside their literals. Any
  ''' returned row means the column exists; errors are shown and give False.
  ''' </summary>
  Public Function isDbColumn(ByVal table As String, ByVal column As String) As Boolean
    Dim result As Boolean = False
    Try
      Dim Sql As String
      Sql = "SELECT 1 FROM syscolumns WHERE id = object_id('" & Replace(table, "'", "''") & "') AND name = '" & Replace(column, "'", "''") & "'"
      Dim rst As ClassRecordset = app.getDbDirekt().createRst(Sql)

      If rst.open() AndAlso rst.count() > 0 Then
        result = True
      End If
    Catch ex As Exception
      ModulMeldung.showError(ex)
    End Try
    Return result
  End Function

#End Region

End Module
