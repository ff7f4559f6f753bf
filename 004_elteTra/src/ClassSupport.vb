' Plain holder for support contact details, filled by ClassApplDef.load.
Imports <xmlns:ns="http://schemas.microsoft.com/office/2006/excel/lists/">

Imports Dart.PowerTCP.Zip

Public Class ClassSupport

    Public actFirma As String
    Public actInternet As String
    Public actEMail As String

    Public actTelefon As String
    Public actTelefax As String

End Class
