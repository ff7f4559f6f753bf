#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for Extensions, Imports, Etc.  This includes
    ''' Log, Computer, User, Forms, Etc.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyExtensions

    End Module
End Namespace

#End If
