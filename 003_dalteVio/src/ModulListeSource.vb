' Helper for WPF combo boxes filled with ClassListeEintrag entries.
Option Compare Text
Imports elteTra

Public Module ModulListeSource
    Function getSelectedValue(box As System.Windows.Controls.ComboBox) As Object
        'gibt den value des gewählten Select-Elements zurück
        Dim retValue As Object = Nothing
        Try
            If box.SelectedItem Is Nothing Then Exit Try
            ' Under Option Compare Text this name comparison ignores case; no selection, or an
            ' item of any other type, yields Nothing.
            If TypeName(box.SelectedItem) = "ClassListeEintrag" Then
                retValue = CType(box.SelectedItem, ClassListeEintrag).wert
            End If
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
End Module
