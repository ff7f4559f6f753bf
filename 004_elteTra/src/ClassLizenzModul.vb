''' <summary>
''' Holds one licence module's values, set once in the constructor. It reports whether the purchase
''' type is miete or mieteBefristet, and whether the module is active today. The activity check
''' passes Today, Nothing as the begin date, and actAblauf to isActivDate, so actBeginn does not
''' affect it. Any exception goes to showError, and the answer then stays False.
''' </summary>
Public Class ClassLizenzModul
    Public actLizenzfeld As String
    Public actKauftyp As modulKaufTyp
    Public actBeginn As DateTime?
    Public actAblauf As DateTime?
    Public actLimited As Boolean
    Public actAnzahl As Integer

    Public Sub New(ByVal lizenzfeld As String, ByVal kauftyp As modulKaufTyp, ByVal beginn As DateTime?, ByVal ablauf As DateTime?, ByVal limited As Boolean, ByVal anzahl As Integer)
        Try
            actLizenzfeld = lizenzfeld
            actKauftyp = kauftyp
            actBeginn = beginn
            actAblauf = ablauf
            actLimited = limited
            actAnzahl = anzahl
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function istMiete() As Boolean
        Dim rueck As Boolean = False

        Try
            rueck = actKauftyp = modulKaufTyp.miete Or actKauftyp = modulKaufTyp.mieteBefristet
        Catch ex As Exception
            showError(ex)
        End Try

        Return rueck
    End Function

    Public Function istAktiv() As Boolean
        Dim rueck As Boolean = False

        Try
            rueck = isActivDate(Today, Nothing, actAblauf)
        Catch ex As Exception
            showError(ex)
        End Try

        Return rueck
    End Function

End Class
