' Stand-in for Outlook (a host program, not to be had here): the Outlook object model members
' PhonePop calls. Saved items are XML files in a folder, contact\, journal\ and appointment\
' under OUTLOOK_STANDIN_DIR (default: the user's local application data, OutlookStandIn), so
' a run can read them back. Items.Find searches the saved contacts with the
' "[Field]='value' or [Field]='value'" filters PhonePop builds; Display shows an item's fields
' in a plain window.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Namespace Outlook

    Public Enum OlDefaultFolders
        olFolderContacts = 10
    End Enum

    Public Class Application
        ''' <param name="itemType">1 appointment, 2 contact, 4 journal entry.</param>
        Public Function CreateItem(ByVal itemType As Integer) As Object
            Select Case itemType
                Case 1 : Return New AppointmentItem
                Case 2 : Return New ContactItem
                Case 4 : Return New JournalItem
            End Select
            Throw New ArgumentException("No such item type: " & itemType)
        End Function

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return New [NameSpace]
        End Function
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class [NameSpace]
        Public Function GetDefaultFolder(ByVal folder As OlDefaultFolders) As MAPIFolder
            Return New MAPIFolder
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property Items As New Items
    End Class

    Public Class Items
        ''' <summary>The first saved contact for which any of the filter's equalities holds.</summary>
        Public Function Find(ByVal filter As String) As ContactItem
            Dim tests As MatchCollection = Regex.Matches(filter, "\[(\w+)\]\s*=\s*'([^']*)'")
            For Each contact As ContactItem In OutlookItem.LoadAll(Of ContactItem)()
                For Each test As Match In tests
                    If CStr(GetType(ContactItem).GetProperty(test.Groups(1).Value).GetValue(contact)) = test.Groups(2).Value Then Return contact
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public MustInherit Class OutlookItem
        ''' <summary>The file the item is saved in; empty until the first Save.</summary>
        Public FileName As String = String.Empty

        Public Shared ReadOnly Property Folder As String
            Get
                Return If(Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR"),
                          Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OutlookStandIn"))
            End Get
        End Property

        Private Shared Function FolderOf(ByVal type As Type) As String
            Return Path.Combine(Folder, type.Name.Replace("Item", String.Empty).ToLowerInvariant)
        End Function

        Public Sub Save()
            Directory.CreateDirectory(FolderOf(Me.GetType))
            If FileName = String.Empty Then FileName = Path.Combine(FolderOf(Me.GetType), Guid.NewGuid.ToString & ".xml")
            Using file As Xml.XmlWriter = Xml.XmlWriter.Create(FileName, New Xml.XmlWriterSettings With {.NewLineHandling = Xml.NewLineHandling.Entitize})
                Dim serializer As New XmlSerializer(Me.GetType)
                serializer.Serialize(file, Me)
            End Using
        End Sub

        Public Shared Function LoadAll(Of T As OutlookItem)() As List(Of T)
            Dim items As New List(Of T)
            If Not Directory.Exists(FolderOf(GetType(T))) Then Return items
            For Each name As String In Directory.GetFiles(FolderOf(GetType(T)), "*.xml")
                Using file As New FileStream(name, FileMode.Open)
                    items.Add(CType(New XmlSerializer(GetType(T)).Deserialize(file), T))
                End Using
            Next
            Return items
        End Function

        ''' <summary>
        ''' Shows the item's fields in a plain window. Outlook shows it in its own process, so the
        ''' window has a thread and message loop of its own, whatever thread calls; modal waits
        ''' until it is closed.
        ''' </summary>
        Public Sub Display(ByVal modal As Boolean)
            Dim fields As New Text.StringBuilder
            For Each field As Reflection.PropertyInfo In Me.GetType.GetProperties
                fields.AppendLine(field.Name & ": " & CStr(field.GetValue(Me)))
            Next
            Dim shown As New Threading.Thread(Sub()
                                                  Dim window As New Form With {.Text = Me.GetType.Name, .Size = New Size(400, 300)}
                                                  window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .Text = fields.ToString})
                                                  System.Windows.Forms.Application.Run(window)
                                              End Sub) With {.IsBackground = True}
            shown.SetApartmentState(Threading.ApartmentState.STA)
            shown.Start()
            If modal Then shown.Join()
        End Sub
    End Class

    Public Class ContactItem
        Inherits OutlookItem
        Public Property FullName As String = String.Empty
        Public Property CompanyName As String = String.Empty
        Public Property Companies As String = String.Empty
        Public Property BusinessTelephoneNumber As String = String.Empty
        Public Property HomeTelephoneNumber As String = String.Empty
        Public Property MobileTelephoneNumber As String = String.Empty
        Public Property BusinessFaxNumber As String = String.Empty
        Public Property HomeFaxNumber As String = String.Empty

        Public ReadOnly Property CompanyAndFullName As String
            Get
                Return String.Join(" ", {CompanyName, FullName}.Where(Function(part) part <> String.Empty))
            End Get
        End Property

        Public ReadOnly Property FullNameAndCompany As String
            Get
                Return String.Join(" ", {FullName, CompanyName}.Where(Function(part) part <> String.Empty))
            End Get
        End Property
    End Class

    Public Class JournalItem
        Inherits OutlookItem
        Public Property Subject As String = String.Empty
        Public Property Type As String = String.Empty
        Public Property Companies As String = String.Empty
        Public Property Start As Date
        Public Property Body As String = String.Empty
    End Class

    Public Class AppointmentItem
        Inherits OutlookItem
        Public Property Subject As String = String.Empty
        Public Property Body As String = String.Empty
        Public Property Start As Date
        Public Property [End] As Date
        Public Property ReminderSet As Boolean
        Public Property ReminderMinutesBeforeStart As Integer
        Public Property IsOnlineMeeting As Boolean
    End Class

End Namespace
