Option Compare Text
Option Explicit On
Option Strict On

Imports elteTra

Public Module ModulExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Sub Refresh(uiElement As Windows.UIElement)
        uiElement.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Render, New Action(AddressOf EmptyMethod))
    End Sub

    Private Sub EmptyMethod()
    End Sub

    ''' <summary>
    ''' testet, ob der String enthalten ist
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsCI(ByVal s As String, ByVal value As String) As Boolean
        ContainsCI = False

        Try

            If s = "" And value = "" Then ContainsCI = True : Exit Function
            If s = "" Or value = "" Then Exit Function
            ContainsCI = s.ToLower.Contains(value.ToLower)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' mit Try 
    ''' </summary>
    ''' <typeparam name="TValue"></typeparam>
    ''' <param name="liste"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsKeyEx(Of TValue)(ByVal liste As Dictionary(Of String, TValue), ByVal value As String) As Boolean
        ContainsKeyEx = False

        Try

            If liste.Count = 0 And value = "" Then ContainsKeyEx = True : Exit Function
            If liste.Count = 0 Or value = "" Then Exit Function
            ContainsKeyEx = liste.ContainsKey(value.ToLower)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' mit Try
    ''' </summary>
    ''' <typeparam name="TValue"></typeparam>
    ''' <param name="liste"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsKeyEx(Of TValue)(ByVal liste As SortedDictionary(Of String, TValue), ByVal value As String) As Boolean
        ContainsKeyEx = False

        Try

            If liste.Count = 0 And value = "" Then ContainsKeyEx = True : Exit Function
            If liste.Count = 0 Or value = "" Then Exit Function
            ContainsKeyEx = liste.ContainsKey(value.ToLower)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' mit Try
    ''' </summary>
    ''' <typeparam name="TValue"></typeparam>
    ''' <param name="liste"></param>
    ''' <param name="key"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddEx(Of TValue)(liste As Dictionary(Of String, TValue), ByVal key As String, ByVal value As TValue)

        Try

            If key = "" Or liste Is Nothing Then Exit Sub
            liste.Add(key.ToLower, value)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' mit Try
    ''' </summary>
    ''' <typeparam name="TValue"></typeparam>
    ''' <param name="liste"></param>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveEx(Of TValue)(liste As Dictionary(Of String, TValue), ByVal key As String)

        Try

            If key = "" Or liste Is Nothing Then Exit Sub
            If ContainsKeyEx(liste, key) Then liste.Remove(key.ToLower)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' vergleicht Double-Zahlen
    ''' </summary>
    ''' <param name="d1"></param>
    ''' <param name="d2"></param>
    ''' <param name="anzahlNachkommastellen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function compareToEx(ByVal d1 As Double, ByVal d2 As Double, anzahlNachkommastellen As Integer) As Integer
        Dim eps As Double
        Dim diff As Double
        compareToEx = 0

        Try

            'die möglichen Unterschiede der Double-Zahlen ergeben sich aus den Nachkommastellen
            'alle Stellen nach der n-ten Stelle soll beim Vergleich ignoriert werden
            eps = Math.Pow(10, -anzahlNachkommastellen)

            'normale Differenzbildung
            diff = d1 - d2

            'Abweichung weniger eps ⟶ beide Werte gleich
            'Abweichung mehr als eps ⟶ beide Werte unterschiedlich
            If Math.Abs(diff) <= eps Then
                compareToEx = 0
            ElseIf (diff < 0) Then
                compareToEx = -1
            Else
                compareToEx = 1
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Module
