' Stand-in for Microsoft Word's COM type library (Microsoft.Office.Interop.Word): Word is a host program that
' is not installed here. Only the types, members, enums and events the project uses are declared; starting
' Word (New Word.Application) throws NotSupportedException, so no document is ever opened.
Namespace Microsoft.Office.Interop.Word

    <System.Runtime.InteropServices.ProgId("Word.Application")>
    Public Class Application
        ''' <summary>
        ''' Declared, but nothing in this stub raises it, while Word raises it each time the
        ''' selection in a document window changes.
        ''' </summary>
        Public Event WindowSelectionChange(Sel As Selection)

        ''' <summary>
        ''' Throws unconditionally, so the Word members below never run and no Document, Range or
        ''' Selection object is ever obtained through this class.
        ''' </summary>
        Public Sub New()
            Throw New NotSupportedException("Microsoft Word ist auf diesem Rechner nicht verfügbar.")
        End Sub

        ''' <summary>
        ''' Auto-properties that only hold the assigned value, and the read-only ones always return
        ''' Nothing; in Word, Visible and ScreenUpdating show the window or stop redrawing, and
        ''' ActiveDocument or Selection return the live document and cursor.
        ''' </summary>
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean
        Public Property WindowState As WdWindowState
        Public ReadOnly Property FocusInMailHeader As Boolean
        Public ReadOnly Property Documents As Object
        Public ReadOnly Property ActiveDocument As Document
        Public ReadOnly Property ActiveWindow As Object
        Public ReadOnly Property Selection As Selection
        Public ReadOnly Property Dialogs As Object

        ''' <summary>
        ''' Throws and ignores SaveChanges, where Word closes and handles open documents as
        ''' SaveChanges directs.
        ''' </summary>
        Public Sub Quit(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Throws, where Word brings its window to the front.
        ''' </summary>
        Public Sub Activate()
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Interface _Document
        ReadOnly Property FullName As String
        ReadOnly Property Name As String
        ReadOnly Property Path As String
        ReadOnly Property Application As Application
        ReadOnly Property Tables As Object
        ReadOnly Property Sections As Object
        ReadOnly Property Fields As Object
        ReadOnly Property Bookmarks As Object
        ReadOnly Property Shapes As Object
        ReadOnly Property InlineShapes As Object
        ReadOnly Property StoryRanges As Object
        ReadOnly Property Windows As Object
        ReadOnly Property MailMerge As Object
        ReadOnly Property PageSetup As Object
        ReadOnly Property Content As Range
        ReadOnly Property ProtectionType As WdProtectionType
        ReadOnly Property HasPassword As Boolean
        Property Saved As Boolean
        Function Range(Optional ByRef Start As Object = Nothing, Optional ByRef [End] As Object = Nothing) As Range
        Sub Activate()
        Sub Close(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
        Sub Save()
        Sub SaveAs(Optional ByRef FileName As Object = Nothing, Optional ByRef FileFormat As Object = Nothing)
        Sub PrintOut(Optional ByRef Background As Object = Nothing, Optional ByRef Collate As Object = Nothing)
        Sub Protect(Type As WdProtectionType, Optional ByRef NoReset As Object = Nothing, Optional ByRef Password As Object = Nothing)
        Sub Unprotect(Optional ByRef Password As Object = Nothing)
        Sub [Select]()
        Sub Undo(Optional ByRef Times As Object = Nothing)
        Function ExportAsFixedFormat(OutputFileName As String, ExportFormat As Integer) As Object
    End Interface

    Public Delegate Sub DocumentEvents2_CloseEventHandler()

    ' Document adds the Close event to _Document (as the PIA's DocumentEvents2_Event does), so
    ' "Handles doc.Close" works; the method is then called through _Document.
    Public Interface Document
        Inherits _Document
        Shadows Event Close As DocumentEvents2_CloseEventHandler
    End Interface

    Public Interface Table
        ReadOnly Property Application As Application
        ReadOnly Property Rows As Object
        ReadOnly Property Columns As Object
        ReadOnly Property Range As Range
        ReadOnly Property Borders As Object
        Function Cell(Row As Integer, Column As Integer) As Cell
        Sub [Select]()
    End Interface

    Public Interface Row
        ReadOnly Property Application As Application
        ReadOnly Property Parent As Object
        ReadOnly Property Cells As Object
        ReadOnly Property Range As Range
        ReadOnly Property Shading As Object
        ReadOnly Property Index As Integer
        ReadOnly Property [Next] As Row
        Property HeightRule As WdRowHeightRule
        Property Height As Single
        Sub Delete()
        Sub [Select]()
    End Interface

    Public Interface Column
        Property Width As Single
        Sub SetWidth(ColumnWidth As Single, RulerStyle As WdRulerStyle)
        ReadOnly Property Cells As Object
        Sub [Select]()
    End Interface

    Public Interface Cell
        ReadOnly Property Range As Range
        ReadOnly Property Borders As Object
        ReadOnly Property Shading As Object
        ReadOnly Property RowIndex As Integer
        ReadOnly Property ColumnIndex As Integer
        ReadOnly Property [Next] As Cell
        Property VerticalAlignment As WdCellVerticalAlignment
        Property Width As Single
        Sub Merge(MergeTo As Cell)
        Sub Split(Optional ByRef NumRows As Object = Nothing, Optional ByRef NumColumns As Object = Nothing)
        Sub [Select]()
    End Interface

    Public Interface Cells
        ReadOnly Property Count As Integer
        Function Item(Index As Integer) As Cell
        ReadOnly Property Shading As Object
        Sub Merge()
        Sub Split(Optional ByRef NumRows As Object = Nothing, Optional ByRef NumColumns As Object = Nothing, Optional ByRef MergeBeforeSplit As Object = Nothing)
        Sub DistributeWidth()
    End Interface

    Public Interface Range
        ReadOnly Property Application As Application
        ReadOnly Property Document As Document
        Property Text As String
        ReadOnly Property Font As Object
        ReadOnly Property ParagraphFormat As Object
        ReadOnly Property Shading As Object
        ReadOnly Property Cells As Object
        ReadOnly Property Tables As Object
        ReadOnly Property InlineShapes As Object
        ReadOnly Property Fields As Object
        ReadOnly Property Find As Object
        ReadOnly Property Information(Type As WdInformation) As Object
        Property Bold As Integer
        Property Start As Integer
        Property [End] As Integer
        ReadOnly Property NextStoryRange As Range
        Sub [Select]()
        Sub Copy()
        Sub Paste()
        Sub Delete()
    End Interface

    Public Interface Selection
        Property Start As Integer
        Property [End] As Integer
        ReadOnly Property Columns As Object
        Sub SetRange(Start As Integer, [End] As Integer)
        Function Delete(Optional ByRef Unit As Object = Nothing, Optional ByRef Count As Object = Nothing) As Integer
        Sub WholeStory()
        Property Text As String
        ReadOnly Property Font As Object
        ReadOnly Property ParagraphFormat As Object
        ReadOnly Property Range As Range
        ReadOnly Property Tables As Object
        ReadOnly Property Cells As Object
        ReadOnly Property Rows As Object
        ReadOnly Property Find As Object
        ReadOnly Property Bookmarks As Object
        ReadOnly Property Information(Type As WdInformation) As Object
        Sub TypeText(Text As String)
        Sub TypeParagraph()
        Sub InsertParagraphBefore()
        Sub InsertBreak(Optional ByRef Type As Object = Nothing)
        Sub InsertRowsAbove(Optional ByRef NumRows As Object = Nothing)
        Sub InsertRowsBelow(Optional ByRef NumRows As Object = Nothing)
        Sub Paste()
        Sub Copy()
        Function EndKey(Optional ByRef Unit As Object = Nothing, Optional ByRef Extend As Object = Nothing) As Integer
        Function MoveDown(Optional ByRef Unit As Object = Nothing, Optional ByRef Count As Object = Nothing, Optional ByRef Extend As Object = Nothing) As Integer
    End Interface

    Public Interface Section
        ReadOnly Property Application As Application
        ReadOnly Property Range As Range
        ReadOnly Property Headers As Object
        ReadOnly Property PageSetup As Object
    End Interface

    Public Interface Field
        ReadOnly Property Code As Range
        ReadOnly Property Result As Range
        ReadOnly Property Type As WdFieldType
        Property Locked As Boolean
        Function Update() As Boolean
    End Interface

    Public Interface Bookmark
        ReadOnly Property Name As String
        ReadOnly Property Range As Range
    End Interface

    Public Interface InlineShape
        Property Width As Single
        Property Height As Single
    End Interface

    Public Interface Dialog
        Function Show(Optional ByRef TimeOut As Object = Nothing) As Integer
        Sub Execute()
    End Interface

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorGray05 = 15987699
        wdColorGray15 = 14277081
        wdColorGray35 = 11711154
    End Enum
    Public Enum WdColorIndex
        wdAuto = 0
    End Enum
    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
    End Enum
    Public Enum WdBreakType
        wdSectionBreakNextPage = 2
        wdPageBreak = 7
    End Enum
    Public Enum WdProtectionType
        wdNoProtection = -1
    End Enum
    Public Enum WdFieldType
        wdFieldIf = 7
    End Enum
    Public Enum WdFindWrap
        wdFindContinue = 1
    End Enum
    Public Enum WdInformation
        wdActiveEndPageNumber = 3
    End Enum
    Public Enum WdMovementType
        wdExtend = 1
    End Enum
    Public Enum WdUnits
        wdCharacter = 1
        wdLine = 5
        wdStory = 6
    End Enum
    Public Enum WdRowHeightRule
        wdRowHeightExactly = 2
    End Enum
    Public Enum WdTextureIndex
        wdTextureNone = 0
    End Enum
    Public Enum WdAutoFitBehavior
        wdAutoFitWindow = 2
    End Enum
    Public Enum WdBorderType
        wdBorderBottom = -3
        wdBorderTop = -1
    End Enum
    Public Enum WdCellVerticalAlignment
        wdCellAlignVerticalTop = 0
    End Enum
    Public Enum WdLineStyle
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
        wdLineStyleDouble = 7
    End Enum
    Public Enum WdRulerStyle
        wdAdjustNone = 0
    End Enum
    Public Enum WdSaveFormat
        wdFormatHTML = 8
    End Enum
    Public Enum WdWindowState
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum
    Public Enum WdWordDialog
        wdDialogFilePrint = 88
    End Enum

End Namespace
