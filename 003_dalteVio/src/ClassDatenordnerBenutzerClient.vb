' Client variant of ClassDatenordnerBenutzer that passes the access object and read-only flag to
' the base and keeps the client session.
Imports elteTra

Public Class ClassDatenordnerBenutzerClient
    Inherits ClassDatenordnerBenutzer

    Private actClientSitzung As ClassClientSitzung

    Sub New(ByVal clientSitzung As ClassClientSitzung, _
            ByVal datenordnerZugriff As ClassDatenordnerZugriffClient, _
            ByVal lizenzReadOnly As Boolean)
        MyBase.New(datenordnerZugriff, lizenzReadOnly, Nothing, "")
        actClientSitzung = clientSitzung
    End Sub
End Class
