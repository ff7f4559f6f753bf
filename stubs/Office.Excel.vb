' Stand-in for Microsoft Excel's COM type library (Microsoft.Office.Interop.Excel): Excel is a host program
' that is not installed here. Only the types, members, enums and events the project uses are declared;
' starting Excel (New Excel.Application / ApplicationClass) throws NotSupportedException.
Namespace Microsoft.Office.Interop.Excel

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' Unlike Excel, where this constructor starts an Excel process, it throws here every time,
        ''' so no Application or ApplicationClass object ever exists and none of its members can be
        ''' reached.
        ''' </summary>
        Public Sub New()
            Throw New NotSupportedException("Microsoft Excel ist auf diesem Rechner nicht verfügbar.")
        End Sub

        ''' <summary>
        ''' These auto-properties only store what is assigned, and the read-only ones always return
        ''' Nothing; in Excel, Visible and ScreenUpdating show the window or pause redrawing, and
        ''' Workbooks, ActiveSheet and the rest return live objects.
        ''' </summary>
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean
        Public Property WindowState As XlWindowState
        Public Property CutCopyMode As Object
        Public ReadOnly Property Workbooks As Object
        Public ReadOnly Property ActiveSheet As Object
        Public ReadOnly Property ActiveCell As Range
        Public ReadOnly Property ActiveWindow As Object
        Public ReadOnly Property Selection As Object
        Public ReadOnly Property Dialogs As Object
        Public ReadOnly Property Cells As Object
        Public ReadOnly Property Columns As Object
        Public ReadOnly Property Rows As Object

        ''' <summary>
        ''' Throws for any address, where Excel returns the addressed cells.
        ''' </summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        ''' <summary>
        ''' Throws instead of closing Excel.
        ''' </summary>
        Public Sub Quit()
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Delegate Sub WorkbookEvents_BeforeCloseEventHandler(ByRef Cancel As Boolean)

    Public Interface Workbook
        Event BeforeClose As WorkbookEvents_BeforeCloseEventHandler
        ReadOnly Property FullName As String
        ReadOnly Property Name As String
        ReadOnly Property Application As Application
        ReadOnly Property ActiveSheet As Object
        ReadOnly Property Worksheets As Object
        Property Saved As Boolean
        Sub Activate()
        Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
        Sub Save()
        Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing)
        Sub PrintOut(Optional Collate As Object = Nothing)
        Sub ExportAsFixedFormat(Type As Integer, Optional Filename As Object = Nothing)
    End Interface

    Public Interface Worksheet
        ReadOnly Property Name As String
        ReadOnly Property Cells As Range
        ReadOnly Property UsedRange As Range
        ReadOnly Property Rows As Range
        ReadOnly Property Columns As Range
        ReadOnly Property PageSetup As Object
        ReadOnly Property Pictures As Object
        Property Visible As XlSheetVisibility
        Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
        Sub [Select](Optional Replace As Object = Nothing)
        Sub Activate()
    End Interface

    Public Interface Range
        Inherits IEnumerable
        ReadOnly Property Application As Application
        Property NumberFormat As Object
        Property Value As Object
        Property Text As Object
        ReadOnly Property Row As Integer
        ReadOnly Property Column As Integer
        ReadOnly Property Left As Object
        ReadOnly Property Top As Object
        ReadOnly Property Width As Object
        ReadOnly Property Height As Object
        ReadOnly Property Worksheet As Worksheet
        ReadOnly Property Cells As Range
        ReadOnly Property Rows As Range
        ReadOnly Property Columns As Range
        ReadOnly Property EntireRow As Range
        ReadOnly Property Font As Object
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
        Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional SearchDirection As Object = Nothing, Optional MatchCase As Object = Nothing) As Range
        Function Copy(Optional Destination As Object = Nothing) As Object
        Function Delete(Optional Shift As Object = Nothing) As Object
        Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
        Function AutoFit() As Object
        Function [Select]() As Object
    End Interface

    Public Interface Picture
        Property Left As Double
        Property Top As Double
        Property Width As Double
        Property Height As Double
    End Interface

    Public Interface Dialog
        Function Show(Optional Arg1 As Object = Nothing) As Boolean
    End Interface

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
    End Enum
    Public Enum XlVAlign
        xlVAlignTop = -4160
    End Enum
    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
    End Enum
    Public Enum XlSheetVisibility
        xlSheetVisible = -1
    End Enum
    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
    End Enum
    Public Enum XlFileFormat
        xlHtml = 44
    End Enum
    Public Enum XlBuiltInDialog
        xlDialogPrinterSetup = 9
    End Enum

End Namespace
