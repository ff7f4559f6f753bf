' Builds connection strings and opens or closes connections for SQL Server (SqlClient), OLE DB
' sources (Access, Excel, dBase, FoxPro) and ODBC. Each open function takes a string from the
' matching getVerbindung builder, constructs the connection, calls Open and returns it. On failure
' it returns Nothing after reporting through showError, or through aBMsgBox when an OLE DB file or
' folder is missing. The endVerbindung subs take the connection ByRef, close it and set the
' caller's variable to Nothing. Option Compare Text makes the extension checks case-insensitive,
' so 'XLSX' and 'xlsx' are treated alike.
Option Compare Text

Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient


Public Module ModulDbVerbindungen

    ''' <summary>
    ''' Selects whether getVerbindungSQLNet embeds user and password or uses integrated Windows
    ''' security.
    ''' </summary>
    Public Enum typAuthentifizierung
        sqlServer = 0
        windows = 1
    End Enum

    ''' <summary>
    ''' Selects the provider branch in openVerbindungOleDb; dBase and FoxPro point at a folder,
    ''' Access and Excel at a file.
    ''' </summary>
    Public Enum oleTyp
        oleAccess = 0
        oleExcel = 1
        oleDBase = 2
        oleFoxpro = 3
    End Enum

    ''' <summary>
    ''' Returns Nothing both when no connection string can be built and when Open throws; only the
    ''' second case shows an error. The Exit Function below leaves the function's default Nothing.
    ''' </summary>
    Public Function openVerbindungSQL(timeout As Integer, server As String, datenbank As String, benutzer As String, kennwort As String, Optional authentifizierung As typAuthentifizierung = typAuthentifizierung.sqlServer) As SqlConnection
        Dim cnn As SqlConnection
        Dim verbindung As String


        Try

            verbindung = getVerbindungSQLNet(timeout, server, datenbank, benutzer, kennwort, authentifizierung)
            If verbindung = "" Then
                Exit Function
            End If

            cnn = New SqlConnection(verbindung)

            cnn.Open()

            Return cnn
        Catch ex As Exception
            openVerbindungSQL = Nothing
            showError(ex, 0, "")
            Exit Function
        End Try

    End Function

    Public Function openVerbindungOleDb(pfad As String, Optional mdwDatei As String = "", Optional userName As String = "", Optional password As String = "", Optional databasePassword As String = "", Optional treiber As oleTyp = oleTyp.oleAccess, Optional NamenInErsterZeile As Boolean = False, Optional dBaseVersion As String = "") As OleDbConnection
        Dim cnn As OleDbConnection
        Dim verbindung As String

        Try

            ' dBase and FoxPro are opened on a folder, so only the folder must exist; every other
            ' type needs the file itself.
            Select Case treiber
                Case oleTyp.oleDBase, oleTyp.oleFoxpro
                    If Not existOrdner(pfad) Then
                        aBMsgBox("Datenbank '{Info1}' nicht gefunden", pfad, "", "", False, System.Windows.MessageBoxImage.None, False)

                        ' Jumping to ende returns Nothing after the message, without a showError
                        ' call.
                        GoTo ende
                    End If
                Case Else
                    If Not existDatei(pfad) Then
                        aBMsgBox("Datenbank '{Info1}' nicht gefunden", pfad, "", "", False, System.Windows.MessageBoxImage.None, False)

                        GoTo ende
                    End If
            End Select

            Select Case treiber
                Case oleTyp.oleExcel
                    verbindung = getVerbindungExcel(pfad, NamenInErsterZeile)
                Case oleTyp.oleAccess
                    verbindung = getVerbindungAccess(pfad, mdwDatei, userName, password, databasePassword)
                Case oleTyp.oleFoxpro, oleTyp.oleDBase
                    ' An empty dBaseVersion lets the builder's optional default apply instead of
                    ' an empty Extended Properties value.
                    If dBaseVersion = "" Then verbindung = getVerbindungDBase(pfad, treiber) Else verbindung = getVerbindungDBase(pfad, treiber, dBaseVersion)
                Case Else
                    verbindung = ""
            End Select

            ' An empty string also results when a builder caught its own exception, so this check
            ' covers that case too.
            If verbindung = "" Then
                GoTo ende
            End If

            cnn = New OleDbConnection(verbindung)

            cnn.Open()

            Return cnn
        Catch ex As Exception
            ' After showError, control falls through to ende, which returns Nothing as well.
            openVerbindungOleDb = Nothing
            showError(ex, 0, "")
        End Try

ende:
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the DSN string directly; for example, dsn 'Lager', user 'admin' and an empty password
    ''' give 'DSN=Lager;Uid=admin;Pwd='. timeout is applied as ConnectionTimeout before Open, and
    ''' any failure returns Nothing after showError.
    ''' </summary>
    Public Function openVerbindungODBCDSN(timeout As Integer, dsn As String, Optional user As String = "", Optional password As String = "") As OdbcConnection
        Dim verbindung As String
        Dim cnn As OdbcConnection

        Try
            verbindung = "DSN=" + dsn + ";Uid=" + user + ";Pwd=" + password

            cnn = New OdbcConnection(verbindung)
            cnn.ConnectionTimeout = timeout

            cnn.Open()

            Return cnn
        Catch ex As Exception
            showError(ex, 0, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as openVerbindungODBCDSN, but for a DSN-less driver and file string from
    ''' getODBCVerbindung.
    ''' </summary>
    Public Function openVerbindungODBC(timeout As Integer, treiber As String, datei As String) As OdbcConnection
        Dim verbindung As String
        Dim cnn As OdbcConnection

        Try

            verbindung = getODBCVerbindung(treiber, datei)

            cnn = New OdbcConnection(verbindung)
            cnn.ConnectionTimeout = timeout

            cnn.Open()

            Return cnn
        Catch ex As Exception
            showError(ex, 0, "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The ByRef parameter lets the caller's variable be reset to Nothing; a Nothing input is
    ''' simply ignored.
    ''' </summary>
    Public Sub endVerbindungSql(ByRef cnn As SqlConnection)

        Try
            If cnn Is Nothing Then
                Exit Sub
            End If

            cnn.Close()

            ' ClearPool also discards the pooled physical connection, so the next SqlConnection
            ' with the same string opens a fresh one instead of reusing it.
            SqlConnection.ClearPool(cnn)

            cnn = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as endVerbindungSql, without pool clearing.
    ''' </summary>
    Public Sub endVerbindungOleDb(ByRef cnn As OleDbConnection)

        Try
            If cnn Is Nothing Then
                Exit Sub
            End If

            cnn.Close()

            cnn = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as endVerbindungOleDb for ODBC connections.
    ''' </summary>
    Public Sub endVerbindungOdbc(ByRef cnn As OdbcConnection)

        Try
            If cnn Is Nothing Then
                Exit Sub
            End If

            cnn.Close()

            cnn = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Sub

    ''' <summary>
    ''' Chooses Jet 4.0 for mdb, mdw and mde and ACE 12.0 for accdb; any other extension leaves the
    ''' provider blank. The data source is quoted. Workgroup file and database password are always
    ''' added, even when empty, and share mode and locking mode 1 are fixed. Example: 'C:\x.accdb'
    ''' with user 'Admin' yields 'Provider=Microsoft.ACE.OLEDB.12.0;User ID=Admin;Password=;Data
    ''' Source="C:\x.accdb";...'.
    ''' </summary>
    Public Function getVerbindungAccess(mdbPfad As String, mdwPfad As String, userName As String, Optional password As String = "", Optional databasePassword As String = "") As String
        Dim version As String = ""
        Dim Result As String

        getVerbindungAccess = ""
        Result = ""

        Try
            Select Case getExtension(mdbPfad)
                Case "mdb", "mdw", "mde"
                    version = "Microsoft.Jet.OLEDB.4.0"
                Case "accdb"
                    version = "Microsoft.ACE.OLEDB.12.0"
            End Select

            Result = "Provider=" & version & ";User ID=" + userName + ";Password=" + password + ";Data Source=" + Chr(34) + mdbPfad + Chr(34) _
            + ";Mode=Share Deny None;Jet OLEDB:System database=" + mdwPfad + ";Jet OLEDB:Database Password=" + databasePassword + ";Jet OLEDB:Database Locking Mode=1;"


            getVerbindungAccess = Result


        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function

    'DSN-lose Verbindung erstellen
    Public Function getVerbindungSQLNet(timeout As Integer, serverName As String, dbName As String, benutzer As String, kennwort As String, Optional authentifizierung As typAuthentifizierung = typAuthentifizierung.sqlServer) As String
        Dim connectionString As String = ""

        Try
            ' An unlisted authentifizierung value leaves the string empty, but a non-empty dbName
            ' still appends ';initial catalog=...'. Example: timeout 30, server 'SRV1', Windows,
            ' db 'Lager' gives 'data source=SRV1;Integrated Security=SSPI;workstation
            ' id=SRV1;packet size=4096;Connect Timeout=30;initial catalog=Lager'.
            Select Case authentifizierung
                Case typAuthentifizierung.sqlServer
                    ' The password and user are enclosed in single quotes, with inner single quotes doubled.
                    connectionString = "data source=" + serverName + ";password='" + Replace(kennwort, "'", "''") + "';user id='" + Replace(benutzer, "'", "''") + "';workstation id=" + serverName + ";packet size=4096;Connect Timeout=" & CStr(timeout)
                Case typAuthentifizierung.windows
                    connectionString = "data source=" + serverName + ";Integrated Security=SSPI;workstation id=" + serverName + ";packet size=4096;Connect Timeout=" & CStr(timeout)
            End Select

            ' Without dbName the login's default database on the server applies.
            If dbName <> "" Then
                connectionString += ";initial catalog=" + dbName
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return connectionString

    End Function

    ''' <summary>
    ''' xlsx and xlsm use ACE 12.0 with 'Excel 12.0'; every other extension, such as xls, uses Jet
    ''' 4.0 with 'Excel 8.0'. IMEX=1 is always set and HDR follows NamenInErsterZeile. The Extended
    ''' Properties value is wrapped in double quotes because it contains semicolons; the Data Source
    ''' is not quoted.
    ''' </summary>
    Public Function getVerbindungExcel(pfad As String, NamenInErsterZeile As Boolean) As String
        Dim verbindung As String = "", strHeader As String, Version As String
        Dim extendedProps As String
        Dim ext As String

        Try

            If NamenInErsterZeile Then
                strHeader = "YES"
            Else
                strHeader = "NO"
            End If

            ext = getExtension(pfad)

            If ext = "xlsx" OrElse ext = "xlsm" Then
                extendedProps = "Excel 12.0"
                Version = "Microsoft.ACE.OLEDB.12.0"
            Else
                extendedProps = "Excel 8.0"
                Version = "Microsoft.Jet.OLEDB.4.0"
            End If

            verbindung = "Provider=" & Version & ";Data Source=" & pfad & ";Extended Properties=" + Chr(34) + extendedProps & ";IMEX=1;HDR=" & strHeader + Chr(34)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return verbindung

    End Function

    ''' <summary>
    ''' FoxPro uses the vfpoledb provider with a trailing backslash on the folder and GENERAL
    ''' collation. dBase uses Jet 4.0 with dBaseVersion as Extended Properties, which is 'dbase 5.0'
    ''' unless given.
    ''' </summary>
    Public Function getVerbindungDBase(ordner As String, Optional treiber As oleTyp = oleTyp.oleFoxpro, Optional dBaseVersion As String = "dbase 5.0") As String
        Dim verbindung As String = ""

        Try
            If treiber = oleTyp.oleFoxpro Then
                verbindung = "Provider=vfpoledb;Data Source=" & ordner & "\;Collating Sequence=GENERAL"
            Else
                verbindung = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ordner & ";Extended Properties=" & dBaseVersion & ";"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return verbindung

    End Function

    ''' <summary>
    ''' The braces let driver names with spaces pass; treiber 'Mein Treiber' and datei 'C:\a.dat'
    ''' give 'Driver={Mein Treiber};Dbq=C:\a.dat;'. Unlike the other builders it has no Try/Catch,
    ''' so errors reach the caller's handler.
    ''' </summary>
    Public Function getODBCVerbindung(treiber As String, datei As String) As String
        Return "Driver={" + treiber + "};Dbq=" + datei + ";"

    End Function

End Module
