Option Compare Text
''' <summary>
''' Ein Feld (Spalte) einer neu anzulegenden Tabelle.
''' </summary>
Public Class ClassFeld

    Public actFeldname As String
    Public actDatentyp As String 'z.B. "nvarchar(50)"
    Public actNULLErlaubt As Boolean
    ''' <summary>
    ''' getSQLString reads neither this flag nor actPrimärschlüssel.
    ''' </summary>
    Public actIndizieren As Boolean
    Public actEinschränkung As String 'z.B. "DF_Data_ChatNachrichten_SendeDatum DEFAULT getdate()"
    Public actPrimärschlüssel As Boolean

#Region "Konstruktor"
    ''' <summary>
    ''' The constructor only assigns fields; any exception is reported through showError instead of
    ''' leaving the constructor.
    ''' </summary>
    Public Sub New(ByVal feldname As String, ByVal datentyp As String, ByVal nullErlaubt As Boolean, ByVal indizieren As Boolean, ByVal einschränkung As String, ByVal primärschlüssel As Boolean)
        Try
            actFeldname = feldname
            actDatentyp = datentyp
            actNULLErlaubt = nullErlaubt
            actIndizieren = indizieren
            actEinschränkung = einschränkung
            actPrimärschlüssel = primärschlüssel
        Catch ex As System.Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Spalten-Definition für CREATE TABLE, z.B. "[SendeDatum] datetime CONSTRAINT DF_Data_ChatNachrichten_SendeDatum DEFAULT getdate()"
    ''' </summary>
    Public Function getSQLString() As String
        getSQLString = ""
        Try
            ' Example: feldname SendeDatum, datentyp datetime, NULL not allowed and constraint
            ' "DF_X DEFAULT getdate()" give "[SendeDatum] datetime NOT NULL CONSTRAINT DF_X
            ' DEFAULT getdate()".
            getSQLString = "[" & actFeldname & "] " & actDatentyp
            If actNULLErlaubt = False Then
                getSQLString = getSQLString & " NOT NULL"
            End If
            ' Nothing compares equal to "" in VB, so a constraint left as Nothing adds no
            ' CONSTRAINT clause.
            If actEinschränkung <> "" Then
                getSQLString = getSQLString & " CONSTRAINT " & actEinschränkung
            End If
        Catch ex As System.Exception
            ' After an exception the function returns whatever text was built so far.
            showError(ex, 0, "")
        End Try
    End Function
#End Region

End Class
