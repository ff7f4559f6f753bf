''' <summary>
''' ODBC database type with no behaviour of its own: both constructors forward to
''' ClassODBCDatenbank, and every member is inherited unchanged.
''' </summary>
Public Class ClassODBCDatenbankSQLAnywhere
    Inherits ClassODBCDatenbank

    '               Datenbank-Objekt erzeugen
    Public Sub New(ByVal timeout As Integer, ByVal dsn As String, Optional ByVal benutzer As String = "", Optional ByVal passwort As String = "")
        MyBase.New(timeout, dsn, benutzer, passwort)
    End Sub

    Public Sub New(ByVal timeout As Integer, ByVal treiber As String, ByVal datei As String)
        MyBase.New(timeout, treiber, datei)
    End Sub


End Class
