' Stand-in for Microsoft Outlook's COM type library (Microsoft.Office.Interop.Outlook): Outlook (MAPI) is a
' host program that is not installed here. Only the types, members, enums and events the project uses are
' declared; starting Outlook (New Outlook.Application) throws NotSupportedException.
Namespace Microsoft.Office.Interop.Outlook

    <System.Runtime.InteropServices.ProgId("Outlook.Application")>
    Public Class Application
        Public Sub New()
            Throw New NotSupportedException("Microsoft Outlook ist auf diesem Rechner nicht verfügbar.")
        End Sub

        ''' <summary>
        ''' Always Nothing in this stub, whereas Outlook returns the current MAPI session.
        ''' </summary>
        Public ReadOnly Property Session As [NameSpace]
        ''' <summary>
        ''' Always Nothing here, where Outlook returns its version string.
        ''' </summary>
        Public ReadOnly Property Version As String

        ''' <summary>
        ''' Throws whatever Type is passed, where Outlook returns the namespace for "MAPI".
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Throws for every item type, where Outlook returns a new unsaved item of that type.
        ''' </summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Throws without reading TemplatePath, where Outlook builds a new item from the template
        ''' file.
        ''' </summary>
        Public Function CreateItemFromTemplate(TemplatePath As String, Optional InFolder As Object = Nothing) As Object
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Throws, where Outlook returns its active explorer window, or Nothing if none is open.
        ''' </summary>
        Public Function ActiveExplorer() As Explorer
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Throws instead of closing Outlook.
        ''' </summary>
        Public Sub Quit()
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Interface [NameSpace]
        ReadOnly Property Folders As Object
        ReadOnly Property CurrentUser As Recipient
        ReadOnly Property Type As String
        Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
        Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As MAPIFolder
        Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object
        Function PickFolder() As MAPIFolder
    End Interface

    Public Interface MAPIFolder
        ReadOnly Property Items As Items
        ReadOnly Property Folders As Object
        ReadOnly Property DefaultItemType As OlItemType
        ReadOnly Property EntryID As String
        ReadOnly Property FolderPath As String
        ReadOnly Property Parent As Object
        Property Name As String
    End Interface

    Public Delegate Sub ItemsEvents_ItemAddEventHandler(Item As Object)

    Public Interface Items
        Inherits IEnumerable
        Event ItemAdd As ItemsEvents_ItemAddEventHandler
        ReadOnly Property Count As Integer
        Property IncludeRecurrences As Boolean
        Default ReadOnly Property Item(Index As Object) As Object
        Function Add(Optional Type As Object = Nothing) As Object
        Function Find(Filter As String) As Object
        Function Restrict(Filter As String) As Items
        Function GetFirst() As Object
        Sub Sort([Property] As String, Optional Descending As Object = Nothing)
    End Interface

    Public Delegate Sub ItemEvents_10_CloseEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_SendEventHandler(ByRef Cancel As Boolean)

    Public Interface _MailItem
        ReadOnly Property Application As Application
        Property [To] As String
        Property CC As String
        Property BCC As String
        Property Subject As String
        Property Body As String
        Property HTMLBody As String
        Property BodyFormat As OlBodyFormat
        ReadOnly Property Recipients As Object
        ReadOnly Property Attachments As Attachments
        ReadOnly Property ItemProperties As ItemProperties
        ReadOnly Property UserProperties As Object
        ReadOnly Property EntryID As String
        ReadOnly Property Sent As Boolean
        ReadOnly Property SentOn As Date
        Property SentOnBehalfOfName As String
        Property SaveSentMessageFolder As MAPIFolder
        ReadOnly Property LastModificationTime As Date
        Function GetInspector() As Inspector
        Sub Send()
        Sub Display(Optional Modal As Object = Nothing)
        Sub Close(SaveMode As OlInspectorClose)
        Sub SaveAs(Path As String, Optional Type As Object = Nothing)
        Sub Save()
        Sub Delete()
    End Interface

    ' MailItem adds the Close and Send events to _MailItem (as the PIA's ItemEvents_10_Event does),
    ' so "Handles mail.Close/Send" works; the methods are then called through _MailItem.
    Public Interface MailItem
        Inherits _MailItem
        Shadows Event Close As ItemEvents_10_CloseEventHandler
        Shadows Event Send As ItemEvents_10_SendEventHandler
    End Interface

    Public Interface AppointmentItem
        ReadOnly Property Application As Application
        ReadOnly Property Attachments As Attachments
        Property Start As Date
        Property [End] As Date
        Property AllDayEvent As Boolean
        Property ReminderSet As Boolean
        Property ReminderMinutesBeforeStart As Integer
        Property Location As String
        Property Sensitivity As OlSensitivity
        Property Categories As String
        Property Subject As String
        Property Body As String
        ReadOnly Property Links As Object
        ReadOnly Property EntryID As String
        ReadOnly Property RecurrenceState As OlRecurrenceState
        ReadOnly Property LastModificationTime As Date
        ReadOnly Property ItemProperties As ItemProperties
        ReadOnly Property UserProperties As Object
        Sub Display(Optional Modal As Object = Nothing)
        Sub Close(SaveMode As OlInspectorClose)
        Sub Save()
        Sub Delete()
    End Interface

    Public Interface MeetingItem
        ReadOnly Property Application As Application
        ReadOnly Property Attachments As Attachments
        Sub Display(Optional Modal As Object = Nothing)
        Property Subject As String
        Property Body As String
        ReadOnly Property EntryID As String
        ReadOnly Property SentOn As Date
        Sub SaveAs(Path As String, Optional Type As Object = Nothing)
        Sub Close(SaveMode As OlInspectorClose)
    End Interface

    Public Interface ReportItem
        ReadOnly Property Application As Application
        Sub Display(Optional Modal As Object = Nothing)
        Property Subject As String
        Property Body As String
        ReadOnly Property EntryID As String
        Sub SaveAs(Path As String, Optional Type As Object = Nothing)
        Sub Close(SaveMode As OlInspectorClose)
    End Interface

    Public Interface TaskItem
        Property Subject As String
        Property Body As String
        Property DueDate As Date
        ReadOnly Property EntryID As String
        ReadOnly Property LastModificationTime As Date
        Sub Display(Optional Modal As Object = Nothing)
        Sub Save()
        Sub Delete()
    End Interface

    Public Interface ContactItem
        Property FirstName As String
        Property LastName As String
        Property FullName As String
        Property Title As String
        Property Suffix As String
        Property CompanyName As String
        Property Birthday As Date
        Property Gender As OlGender
        Property Email1Address As String
        Property Email2Address As String
        Property Email3Address As String
        Property PersonalHomePage As String
        Property BusinessHomePage As String
        Property Profession As String
        ReadOnly Property MailingAddress As String
        Property MailingAddressStreet As String
        Property MailingAddressPostalCode As String
        Property MailingAddressCity As String
        Property MailingAddressPostOfficeBox As String
        Property BusinessTelephoneNumber As String
        Property Business2TelephoneNumber As String
        Property HomeTelephoneNumber As String
        Property MobileTelephoneNumber As String
        Property BusinessFaxNumber As String
        Property HomeFaxNumber As String
        Property Body As String
        Property Categories As String
        ReadOnly Property Links As Object
        ReadOnly Property EntryID As String
        ReadOnly Property LastModificationTime As Date
        ReadOnly Property ItemProperties As ItemProperties
        ReadOnly Property UserProperties As Object
        Sub AddPicture(Path As String)
        Sub Display(Optional Modal As Object = Nothing)
        Sub Save()
        Sub Delete()
    End Interface

    Public Interface Attachments
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Object) As Attachment
        Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
    End Interface

    Public Interface Attachment
        ReadOnly Property FileName As String
        Sub SaveAsFile(Path As String)
    End Interface

    Public Interface Recipient
        ReadOnly Property Name As String
        ReadOnly Property Address As String
        Function Resolve() As Boolean
    End Interface

    Public Interface Inspector
        ReadOnly Property EditorType As OlEditorType
        ReadOnly Property WordEditor As Object
        Sub Activate()
        Sub Display(Optional Modal As Object = Nothing)
    End Interface

    Public Interface Explorer
        ReadOnly Property Selection As Object
        Sub Activate()
    End Interface

    Public Interface ItemProperties
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Object) As ItemProperty
    End Interface

    Public Interface ItemProperty
        ReadOnly Property Name As String
        Property Value As Object
    End Interface

    Public Interface UserProperty
        ReadOnly Property Name As String
        Property Value As Object
    End Interface

    Public Enum OlItemType
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
    End Enum
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderContacts = 10
    End Enum
    Public Enum OlInspectorClose
        olDiscard = 1
    End Enum
    Public Enum OlSaveAsType
        olMSG = 3
    End Enum
    Public Enum OlGender
        olUnspecified = 0
        olFemale = 1
        olMale = 2
    End Enum
    Public Enum OlBodyFormat
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum
    Public Enum OlEditorType
        olEditorText = 1
        olEditorWord = 4
    End Enum
    Public Enum OlRecurrenceState
        olApptNotRecurring = 0
    End Enum
    Public Enum OlSensitivity
        olNormal = 0
        olPrivate = 2
    End Enum

End Namespace
