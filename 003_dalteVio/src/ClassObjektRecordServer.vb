' Wraps a database record, passed on to the base class, together with the server application and
' the object definition describing it.
Imports elteTra

Public Class ClassObjektRecordServer
    Inherits ClassDbRecordEx
    Public actApplikation As ClassApplikationServer
    Public actDef As ClassObjektDefinition

    Public Sub New(applikation As ClassApplikationServer, def As ClassObjektDefinition, record As ClassDbRecord)
        MyBase.New(record)
        actApplikation = applikation
        actDef = def
    End Sub
End Class
