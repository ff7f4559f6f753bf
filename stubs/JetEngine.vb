' Stand-in for the COM library JRO (Jet and Replication Objects): the Jet engine that compacts an
' Access file. COM and Jet don't run here; this lets the project's code compile and run up to that call.
Namespace JRO
    Public Class JetEngine
        Public Sub CompactDatabase(SourceConnection As String, DestConnection As String)
            Throw New NotSupportedException("JRO.JetEngine (Jet/COM) is not available on this machine.")
        End Sub
    End Class
End Namespace
