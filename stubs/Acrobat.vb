' Stand-in for Adobe Acrobat's COM type libraries (Acrobat, AFORMAUTLib): Acrobat is a host program that is
' not installed here. The project creates these objects by CLSID (Activator.CreateInstance), which fails
' without Acrobat; only the members the project calls are declared.

Namespace Acrobat

    Public Interface AcroApp
        Function [Exit]() As Boolean
        Function Hide() As Boolean
        Function Show() As Boolean
    End Interface

    Public Interface CAcroAVDoc
        Function Open(szFullPath As String, szTempTitle As String) As Boolean
        Function BringToFront() As Boolean
        Function Close(bNoSave As Integer) As Boolean
        Function GetPDDoc() As Object
        Function PrintPagesSilent(nFirstPage As Integer, nLastPage As Integer, nPSLevel As Integer, bBinaryOk As Integer, bShrinkToFit As Integer) As Boolean
    End Interface

    Public Interface AcroAVDoc
        Inherits CAcroAVDoc
    End Interface

    Public Interface CAcroPDDoc
        Function Save(nType As Short, szFullPath As String) As Boolean
        Function Close() As Boolean
    End Interface

End Namespace

Namespace AFORMAUTLib

    Public Interface AFormApp
        ReadOnly Property Fields As Object
    End Interface

    Public Interface Field
        Property IsReadOnly As Boolean
        ReadOnly Property Type As String
        ReadOnly Property Name As String
        Property DefaultValue As String
        Property Value As String
        Property Alignment As String
        Property TextSize As Short
    End Interface

End Namespace
