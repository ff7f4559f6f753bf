Option Compare Text

Imports System.Collections.ObjectModel
Imports elteTra

''' <summary>
''' Eine Liste zur Verwendung als StandardItemSource
''' Die Liste kann entweder dazu verwendet werden, reine String-Listen anzuzeigen. In diesem Fall wird die Eigenschaft .wert in der Liste angezeigt
''' Sollen in der Liste Paare angezeigt werden, die z.B. einen DB-Wert und einen diesem zugeordneten Info-Wert anzeigen, so wird bei .info die
''' Information abgelegt und bei .value der DB-Wert. In diesem Fall wird dann nur die .info-Eigenschaft angezeigt.
''' </summary>
Public Class ClassListeSource
    Inherits ObservableCollection(Of ClassListeEintrag)

    ''' <summary>
    ''' Flag, das nach Konstruktor gesetzt werden kann. True: Kodiert, false: nicht
    ''' </summary>
    Public actKodiert As Boolean

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    Public Sub New(ByVal kodiert As Boolean)
        Try
            Me.actKodiert = kodiert
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fügt einen vorhandenen Eintrag ein
    ''' </summary>
    ''' <param name="eintrag">Das Object <see cref="ClassListeEintrag"></see></param>
    ''' <param name="checkDuplicate">Kontrolliert ob bereits ein Eintrag vorhanden ist</param>
    ''' <returns>Der Eintrag von <see cref="ClassListeSource"></see> als Referenz</returns>
    Public Function addEintrag(eintrag As ClassListeEintrag,
                               Optional checkDuplicate As Boolean = False) As ClassListeEintrag
        Dim erg As ClassListeEintrag = Nothing
        Try
            If checkDuplicate Then
                ' The duplicate test uses findEintrag's rule: wert for coded lists, info
                ' otherwise. If a match exists, the existing entry is returned and nothing is
                ' added.
                erg = Me.findEintrag(eintrag.wert, eintrag.info)
                If Not erg Is Nothing Then
                    Exit Try
                End If
            End If
            ' Option Compare Text applies to this file, so every = and <> string comparison below
            ' ignores case.
            Me.Add(eintrag)
            erg = eintrag
        Catch ex As Exception
            showError(ex)
        End Try

        Return erg


    End Function

    ''' <summary>
    ''' Fügt einen neuen Eintrag ein
    ''' </summary>
    ''' <param name="wert">Der Wert</param>
    ''' <param name="info">Die Info</param>
    ''' <param name="checkDuplicate">Kontrolliert ob bereits ein Eintrag vorhanden ist</param>
    ''' <returns>Der Eintrag von <see cref="ClassListeSource"></see> als Referenz</returns>
    Public Function addEintrag(ByVal wert As Object,
                               ByVal info As String,
                               Optional ByVal checkDuplicate As Boolean = False) As ClassListeEintrag
        Dim erg As ClassListeEintrag = Nothing
        Try
            ' The constructor takes info first and wert second, the reverse of this method's
            ' parameters.
            Dim eintrag As New ClassListeEintrag(info, wert)

            erg = Me.addEintrag(eintrag, checkDuplicate)

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg


    End Function

    Public Sub removeEintrag(ByVal wert As Object, ByVal info As String)
        Try
            ' Only the first matching entry is removed.
            Dim eintrag As ClassListeEintrag = Me.findEintrag(wert, info)

            If eintrag Is Nothing Then
                Exit Sub
            End If

            Me.Remove(eintrag)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function findEintrag(wert As Object,
                               info As String) As ClassListeEintrag
        Dim erg As ClassListeEintrag = Nothing
        Try
            Dim listeEintrag As ClassListeEintrag
            For i As Integer = 0 To Count - 1
                listeEintrag = Me.Item(i)
                ' Coded lists match only on the string form of wert and ignore info. Uncoded lists
                ' match only on info and ignore wert. The first match wins.
                If Me.actKodiert Then
                    If nzStr(wert) <> nzStr(listeEintrag.wert) Then
                        Continue For
                    End If
                    erg = listeEintrag
                    Exit Try
                Else
                    ' The comparison ignores case, so "Abc" finds an entry "ABC".
                    If info = listeEintrag.info Then
                        erg = listeEintrag
                        Exit Try
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Zu einem kodierten Wert die info zurückgeben
    ''' </summary>
    ''' <param name="wert">Der kodierte Wert</param>
    ''' <returns>String Information, nothing bei Fehler
    ''' </returns>
    Public Function codeToString(ByVal wert As Object) As String
        Dim erg As String = ""
        Try
            If wert Is Nothing Then
                Exit Try
            End If
            If Me.actKodiert = False Then
                ' Uncoded lists show a message and return "". Nothing also returns "".
                aBMsgBox("codeToString nur für kodierte Liste")
                Exit Try
            End If

            ' The empty info is irrelevant here, because coded lists compare wert only.
            Dim eintrag As ClassListeEintrag = Me.findEintrag(wert, "")
            If eintrag Is Nothing Then
                ' An unknown code is shown as its own string form instead of an empty text.
                erg = nzStr(wert)
            Else
                erg = eintrag.info
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    Public Function isPlatzhalterListe() As Boolean
        Dim erg As Boolean = False
        Try
            Dim eintrag As ClassListeEintrag
            For Each eintrag In Me
                ' InStr returns a position, and any value above 0 counts as True. One wert
                ' containing '{' marks the whole list.
                If InStr(nzStr(eintrag.wert), "{") Then
                    erg = True
                    Exit Try
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg
    End Function
End Class

''' <summary>
''' Ein Eintrag in <see cref="ClassListeSource"></see> besteht aus Wert und zugehöriger Info
''' </summary>
''' <remarks>
''' Die Info enthält einen Anzeigetext, der anstelle des Wertes angezeigt werden kann, Die Info muss eindeutig sein Wert nicht
''' Wert enthält den eigentlichen Wert, auch hier ist der Wert eindeutig in der Liste
''' Es gibt die Möglichkeit, dass es sich um eine Liste handelt, bei der bei Dateneingabe Einträge automatisch der Quelle hinzugefügt
''' werden. Beispiele sind Projekt, Suchbegriffe; Sie sind sowohl für Wert als auch für Info eindeutig,
''' nur diejenigen eindeutig, die mindestens einmal verwendet wurden.
''' </remarks>
Public Class ClassListeEintrag
    ''' <summary>
    ''' Standartmethode um den Wert auszulesen
    ''' </summary>
    ''' <returns>Wert</returns>
    Public Overrides Function ToString() As String
        Dim erg As String = ""
        Try

            ' The list shows info, not wert, because ToString returns info.
            erg = Me.actInfo

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    Private actInfo As String   ' Der Info-Text 
    Public Property info As String
        Get
            Return Me.actInfo
        End Get
        Set(ByVal value As String)
            Me.actInfo = value
        End Set
    End Property

    Private actWert As Object   ' Der Wert 
    Public Property wert As Object
        Get
            Return Me.actWert
        End Get
        Set(ByVal value As Object)
            Me.actWert = value
        End Set
    End Property

    ' Flag zeigt an, dass ein Eintrag z.B. bei Dateninputs automatisch zur Liste geadded wird!
    Public actAutoInsert As Boolean

    Public Sub New(info As String,
                   wert As Object,
                   Optional flagAutoInsert As Boolean = False)

        Try
            Me.actInfo = info
            Me.actWert = wert
            Me.actAutoInsert = flagAutoInsert
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
