' Replaces a SQL Server CLR assembly in a user database and recreates the CLR functions,
' procedures and triggers bound to it, copying their signatures from an original database.
' alterAssembly is the entry point and acts only when the version check reports a difference. It
' then calls dropSqlAssembly, which removes every CLR object and then the assembly from the user
' database. After that it calls addSqlAssembly, which loads the DLL from a server-side folder and
' rebuilds each CLR object from the original database's catalog views. The getSQLCreate helpers
' turn catalog rows into CREATE ... EXTERNAL NAME statements that point to the classes
' assemblyName.UserDefinedFunctions, .StoredProcedures and .Triggers.
Option Compare Text
Imports elteTra
Public Module ModulSqlAssemblyAnpassen

#Region "alterAssembly"
    ''' <summary>
    ''' Returns True both when no difference was found and when drop and add both succeeded. It
    ''' stops at the first failing step and returns False without undoing a drop that has already
    ''' run.
    ''' </summary>
    Public Function alterAssembly(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal datenordnerClientSicht As String, ByVal datenordnerServerSicht As String, ByVal assemblyName As String) As Boolean
        alterAssembly = False
        Try
            ' The cast requires dbInterfaceUser to be a ClassMSSQLDatenbank; the check gets both
            ' the client and the server view of the data folder.
            If ModulSqlServer.assemblyVersionUnterschiedlich(CType(dbInterfaceUser, ClassMSSQLDatenbank), datenordnerClientSicht, datenordnerServerSicht, assemblyName) = True Then
                ' Drop must run first, because an assembly cannot be removed while CLR objects
                ' still reference it and CREATE ASSEMBLY fails on a name that already exists.
                If dropSqlAssembly(dbInterfaceUser, assemblyName) = False Then Exit Function
                If addSqlAssembly(dbInterfaceOrg, dbInterfaceUser, assemblyName, datenordnerServerSicht) = False Then Exit Function
            End If
            alterAssembly = True
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function
#End Region

#Region "Assembly löschen"
    ''' <summary>
    ''' Drops, in name order, every CLR scalar function (FS), CLR procedure (PC) and CLR trigger
    ''' (TA) in the user database, whichever assembly it belongs to, and then the named assembly if
    ''' it exists. Returns False as soon as loading or any DROP fails, leaving the earlier drops in
    ''' effect.
    ''' </summary>
    Public Function dropSqlAssembly(ByVal dbInterfaceUser As ClassDatenbank, ByVal assemblyName As String) As Boolean
        Dim sSql As String
        Dim name As String
        Dim type As String
        Dim funktionsTyp As String = ""

        dropSqlAssembly = False
        Try
            Dim recordList As ClassDbRecordList = dbInterfaceUser.loadRecords("sys.objects", "type IN ('FS','PC','TA')", "name,type", "name", 0)
            If recordList Is Nothing Then Exit Function
            Dim record As ClassDbRecord
            For Each record In recordList

                name = nzStr(record.getValue("name", True))
                type = nzStr(record.getValue("type", True))

                ' The query filter admits only these three codes, so funktionsTyp is always set
                ' for the current row. Example: a row (Foo, PC) gives "DROP PROCEDURE [Foo]".
                If type = "FS" Then
                    funktionsTyp = "FUNCTION"
                ElseIf type = "PC" Then
                    funktionsTyp = "PROCEDURE"
                ElseIf type = "TA" Then
                    funktionsTyp = "TRIGGER"
                End If

                sSql = "DROP " & funktionsTyp & " [" & name & "]"

                If dbInterfaceUser.execute(sSql, True, "", True) = False Then Exit Function


            Next

            ' Checked first so that a database that never had the assembly still counts as
            ' success.
            If checkSqlAssemblyVorhanden(dbInterfaceUser, assemblyName) Then

                ' WITH NO DEPENDENTS removes only this assembly and leaves any assemblies it
                ' references in place.
                sSql = "DROP ASSEMBLY " & assemblyName & " WITH NO DEPENDENTS"

                If dbInterfaceUser.execute(sSql, True, "", True) = False Then Exit Function

            End If


            dropSqlAssembly = True
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Looks up assembly_id by name, with single quotes doubled. A failed lookup returns False;
    ''' otherwise any non-empty id means the assembly exists.
    ''' </summary>
    Private Function checkSqlAssemblyVorhanden(ByVal db As ClassDatenbank, ByVal assemblyName As String) As Boolean
        checkSqlAssemblyVorhanden = False
        Dim DLookupValue As Object = Nothing
        Try
            If db.dLookupSel("sys.assemblies", "assembly_id", "name='" & Replace(assemblyName, "'", "''") & "'", DLookupValue, "", "") = False Then Exit Function
            checkSqlAssemblyVorhanden = (nzStr(DLookupValue) <> "")
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function
#End Region

#Region "Assembly anlegen"
    ''' <summary>
    ''' datenordner must be a path as seen from the SQL Server machine, because CREATE ASSEMBLY
    ''' reads the file there. alterAssembly passes the server view of the folder. The DLL is
    ''' expected as assemblyName.dll and is registered with PERMISSION_SET SAFE.
    ''' </summary>
    Public Function addSqlAssembly(ByVal dbInterfaceOrg As ClassDatenbank, ByVal dbInterfaceUser As ClassDatenbank, ByVal assemblyName As String, ByVal datenordner As String) As Boolean
        Dim sSql As String = ""
        Dim funktionsName As String
        Dim funktionsTyp As String
        Dim ParentObjectID As String
        Dim ObjectID As String

        addSqlAssembly = False
        Try
            'Assembly anlegen
            sSql = "CREATE ASSEMBLY " & assemblyName & " AUTHORIZATION [dbo] FROM '" & Replace(datenordner & "\" & assemblyName & ".dll", "'", "''") & "' WITH PERMISSION_SET = SAFE"
            If dbInterfaceUser.execute(sSql, True, "", True) = False Then Exit Function

            'Funktionen neu erzeugen
            Dim recordList As ClassDbRecordList = dbInterfaceOrg.loadRecords("sys.objects", "type IN ('FS','PC','TA')", "name,type,object_id,parent_object_id", "name", 0)
            If recordList Is Nothing Then Exit Function
            Dim record As ClassDbRecord
            For Each record In recordList
                funktionsName = nzStr(record.getValue("name", True))
                funktionsTyp = nzStr(record.getValue("type", True))
                ' parent_object_id matters only for triggers, where it names the table the trigger
                ' is attached to.
                ParentObjectID = nzStr(record.getValue("parent_object_id", True))
                ObjectID = nzStr(record.getValue("object_id", True))

                Select Case funktionsTyp
                    Case "FS"
                        sSql = getSQLCreateFunction(dbInterfaceOrg, ObjectID, funktionsName, assemblyName)
                    Case "PC"
                        sSql = getSQLCreateProcedure(dbInterfaceOrg, ObjectID, funktionsName, assemblyName)
                    Case "TA"
                        sSql = getSQLCreateTrigger(dbInterfaceOrg, ObjectID, ParentObjectID, funktionsName, assemblyName)
                End Select

                If dbInterfaceUser.execute(sSql, True, "", True) = False Then Exit Function
            Next

            addSqlAssembly = True
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Function getSQLCreateFunction(ByVal dbInterfaceOrg As ClassDatenbank, ByVal objectID As String, ByVal funktionsName As String, ByVal assemblyName As String) As String
        Dim parameterName As String
        Dim parameterSqlDatentyp As Integer
        Dim typName As String = ""
        Dim laenge As Integer
        Dim outputJN As Boolean
        Dim parameter As String = ""
        Dim [return] As String = ""

        getSQLCreateFunction = ""
        Try
            Dim recordList As ClassDbRecordList = dbInterfaceOrg.loadRecords("sys.all_parameters", "object_id='" & Replace(objectID, "'", "''") & "'", "name, system_type_id, max_length, is_output", "parameter_id", 0)
            If recordList Is Nothing Then Exit Function
            Dim record As ClassDbRecord
            For Each record In recordList
                parameterName = nzStr(record.getValue("name", True))
                parameterSqlDatentyp = nzInt(record.getValue("system_type_id", True))
                laenge = nzInt(record.getValue("max_length", True))
                outputJN = nzBool(record.getValue("is_output", True))

                Select Case parameterSqlDatentyp
                    Case GlobalsE.SystemtypenE.SystemtypDatetime
                        typName = "DATETIME"
                    Case GlobalsE.SystemtypenE.SystemtypBit
                        typName = "BIT"
                    Case GlobalsE.SystemtypenE.SystemtypNVarchar

                        ' -1 (MAX) becomes 4000; other lengths are in bytes and are halved. Example: -1
                        ' gives "NVARCHAR (4000)".
                        If laenge = -1 Then laenge = 4000 Else laenge = laenge \ 2
                        typName = "NVARCHAR (" & CStr(laenge) & ")"

                End Select

                ' A scalar function's return value appears in sys.all_parameters as an output row
                ' with an empty name. It is therefore used as the RETURNS type instead of being
                ' listed as a parameter.
                If outputJN = True Then
                    [return] = typName
                Else
                    If parameter <> "" Then parameter = parameter & ", "
                    parameter = parameter & parameterName & " " & typName
                End If

            Next
            ' Without inputs the list becomes a single space, giving "f( )" and keeping the
            ' parentheses a function declaration needs.
            If parameter = "" Then parameter = " "
            getSQLCreateFunction = "CREATE FUNCTION [dbo].[" & funktionsName & "](" & parameter & ") RETURNS " & [return] & ""
            getSQLCreateFunction = getSQLCreateFunction & " AS EXTERNAL NAME [" & assemblyName & "].[" & assemblyName & ".UserDefinedFunctions].[" & funktionsName & "]"

        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds CREATE PROCEDURE from sys.all_parameters in parameter_id order with the same type
    ''' mapping as getSQLCreateFunction. No row is treated as a return value, so every row is listed
    ''' as a parameter.
    ''' </summary>
    Private Function getSQLCreateProcedure(ByVal dbInterfaceOrg As ClassDatenbank, ByVal objectID As String, ByVal funktionsName As String, ByVal assemblyName As String) As String
        Dim parameterName As String
        Dim parameterSqlDatentyp As Integer
        Dim typName As String = ""
        Dim laenge As Integer
        Dim parameter As String = ""

        getSQLCreateProcedure = ""
        Try
            Dim recordList As ClassDbRecordList = dbInterfaceOrg.loadRecords("sys.all_parameters", "object_id='" & Replace(objectID, "'", "''") & "'", "name, system_type_id, max_length", "parameter_id", 0)
            If recordList Is Nothing Then Exit Function
            Dim record As ClassDbRecord
            For Each record In recordList
                parameterName = nzStr(record.getValue("name", True))
                parameterSqlDatentyp = nzInt(record.getValue("system_type_id", True))
                laenge = nzInt(record.getValue("max_length", True))

                Select Case parameterSqlDatentyp
                    Case GlobalsE.SystemtypenE.SystemtypDatetime
                        typName = "DATETIME"
                    Case GlobalsE.SystemtypenE.SystemtypBit
                        typName = "BIT"
                    Case GlobalsE.SystemtypenE.SystemtypNVarchar

                        ' Same conversion of byte length to character count as in
                        ' getSQLCreateFunction.
                        If laenge = -1 Then laenge = 4000 Else laenge = laenge \ 2
                        typName = "NVARCHAR (" & CStr(laenge) & ")"

                End Select

                If parameter <> "" Then parameter = parameter & ", "
                parameter = parameter & parameterName & " " & typName

            Next
            ' Parentheses are added only when parameters exist; a procedure without parameters
            ' yields "CREATE PROCEDURE [dbo].[p] AS EXTERNAL NAME ...".
            If parameter <> "" Then parameter = "(" & parameter & ")"


            getSQLCreateProcedure = "CREATE PROCEDURE [dbo].[" & funktionsName & "]" & parameter & " AS EXTERNAL NAME [" & assemblyName & "].[" & assemblyName & ".StoredProcedures].[" & funktionsName & "]"


        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Resolves the trigger's table by name from tabellenObjectID and its firing events from
    ''' sys.trigger_events. Returns an empty string when the table name is not found or the events
    ''' cannot be loaded.
    ''' </summary>
    Private Function getSQLCreateTrigger(ByVal dbInterfaceOrg As ClassDatenbank, ByVal objectID As String, ByVal tabellenObjectID As String, ByVal triggerName As String, ByVal assemblyName As String) As String
        Dim DLookupValue As Object = Nothing
        Dim tabelle As String
        Dim cmdType As String = ""

        getSQLCreateTrigger = ""
        Try
            'Tabelle ermitteln, an welche der Trigger angehängt ist
            If dbInterfaceOrg.dLookupSel("sys.objects", "name", "object_id='" & Replace(tabellenObjectID, "'", "''") & "'", DLookupValue, "", "") = False Then Exit Function
            tabelle = nzStr(DLookupValue)
            If tabelle = "" Then Exit Function

            Dim recordList As ClassDbRecordList = dbInterfaceOrg.loadRecords("sys.trigger_events", "object_id='" & Replace(objectID, "'", "''") & "'", "type_desc", "type", 0)
            If recordList Is Nothing Then Exit Function
            Dim record As ClassDbRecord
            ' Each event row adds its type_desc in type order. Example: INSERT and UPDATE rows
            ' give "FOR INSERT, UPDATE".
            For Each record In recordList
                If cmdType <> "" Then cmdType = cmdType & ", "
                cmdType = cmdType & nzStr(record.getValue("type_desc", True))
            Next

            ' Both the trigger and its table are placed in schema dbo, and the trigger is bound to
            ' the assembly's Triggers class by the same name.
            getSQLCreateTrigger = "CREATE TRIGGER [dbo].[" & triggerName & "] ON [dbo].[" & tabelle & "] FOR " & cmdType & " AS EXTERNAL NAME [" & assemblyName & "].[" & assemblyName & ".Triggers].[" & triggerName & "]"


        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Function

#End Region

End Module
