' Holds a text label, a value of any type and a checked flag for one list entry. The constructor
' sets all three together, and three properties then read or replace them, each passing straight
' through to its private field. The class derives from the WPF DataTemplate but adds no template
' content of its own.
Imports System.Windows
Imports elteTra

Public Class ClassCheckedListItem
    '=====================================================
    Inherits DataTemplate
    '-------------------------------------------------------
    Private actInfo As String
    ''' <summary>
    ''' actValue is typed Object, so any value, including Nothing, is kept as given, and callers
    ''' must cast it back to its real type.
    ''' </summary>
    Private actValue As Object
    Private actIsChecked As Boolean
    '=====================================================
    Public Sub New(ByVal info As String,
                   ByVal value As Object,
                   ByVal checked As Boolean)
        '-----------------------------------------------------------
        Try
            '-----------------
            actInfo = info
            actValue = value
            actIsChecked = checked
            '-----------------
        Catch ex As Exception
            '-------------------
            showError(ex, 0)
            '-------------------
        End Try
        '-----------------------------------------------------------
    End Sub
    ''' <summary>
    ''' info, value and isChecked are plain properties with no change notification, so a WPF binding
    ''' does not see later changes made through these setters.
    ''' </summary>
    Public Property info As String
        '-----------------------------------------------------------
        Get
            Return actInfo
        End Get
        Set(value As String)
            actInfo = value
        End Set
    End Property
    Public Property value As Object
        '-----------------------------------------------------------
        Get
            Return actValue
        End Get
        Set(value As Object)
            actValue = value
        End Set
    End Property
    Public Property isChecked As Boolean
        '-----------------------------------------------------------
        Get
            Return actIsChecked
        End Get
        Set(value As Boolean)
            actIsChecked = value
        End Set
    End Property
    '=====================================================
End Class
