' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): one running session over an
' in-memory mailbox loaded from a folder (see Mailbox.vb). Saves, deletes, copies, moves, flags and
' categories change that memory; windows and their events are driven by the host program through
' Application.Start, OpenExplorer, OpenInspector, SendItem, RaiseQuit and the Explorer's host members.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderContacts = 10
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olTaskItem = 3
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
    End Enum

    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
    End Enum

    Public Enum OlFlagIcon
        olNoFlagIcon = 0
        olPurpleFlagIcon = 1
        olOrangeFlagIcon = 2
        olGreenFlagIcon = 3
        olYellowFlagIcon = 4
        olBlueFlagIcon = 5
        olRedFlagIcon = 6
    End Enum

    ''' <summary>The running session. Every instance (New, CreateObject("Outlook.Application")) joins it;
    ''' its events are raised on the instance Start returned.</summary>
    <ProgId("Outlook.Application")>
    Public Class Application
        Friend Shared Running As Application
        Private Shared ReadOnly explorerList As New Explorers()
        Private Shared ReadOnly inspectorList As New Inspectors()
        Private Shared mailbox As [NameSpace]

        Public Event Startup()
        Public Event Quit()
        Public Event ItemSend(Item As Object, ByRef Cancel As Boolean)

        Shared Sub New()
            ComStandIn.Install()
        End Sub

        ''' <summary>Host side: loads the mailbox folder and becomes the running session.</summary>
        Public Shared Function Start(mailboxDir As String) As Application
            mailbox = OutlookMailbox.Load(mailboxDir)
            explorerList.List.Clear()
            inspectorList.List.Clear()
            Running = New Application()
            Return Running
        End Function

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return mailbox
            End Get
        End Property

        ''' <summary>
        ''' Type is ignored, so any string returns the session, whereas Outlook's GetNamespace
        ''' supports only "MAPI".
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            Return mailbox
        End Function

        Public ReadOnly Property Explorers As Explorers
            Get
                Return explorerList
            End Get
        End Property

        Public ReadOnly Property Inspectors As Inspectors
            Get
                Return inspectorList
            End Get
        End Property

        ''' <summary>
        ''' This returns the explorer opened most recently, not the topmost one as Outlook does. It
        ''' returns Nothing after Start clears the list and before OpenExplorer is called.
        ''' </summary>
        Public Function ActiveExplorer() As Explorer
            Return explorerList.List.LastOrDefault()
        End Function

        Public Function ActiveInspector() As Inspector
            Return inspectorList.List.LastOrDefault()
        End Function

        Public Function CreateObject(ObjectName As String) As Object
            Return Interaction.CreateObject(ObjectName)
        End Function

        Public Function CreateItem(ItemType As OlItemType) As Object
            Return OutlookItem.Create(OutlookItem.ClassOf(ItemType))
        End Function

        ''' <summary>Host side: opens the main window on a folder.</summary>
        Public Function OpenExplorer(folder As MAPIFolder) As Explorer
            Dim window As New Explorer(folder)
            explorerList.List.Add(window)
            Return window
        End Function

        ''' <summary>Host side: opens an item's window, unless the item's Open event cancels it (then Nothing).</summary>
        Public Function OpenInspector(item As Object) As Inspector
            Dim mail = TryCast(item, MailItem)
            If mail IsNot Nothing AndAlso mail.RaiseOpen() Then Return Nothing
            Dim window As New Inspector(item)
            inspectorList.List.Add(window)
            inspectorList.RaiseNewInspector(window)
            Return window
        End Function

        ''' <summary>Host side: sends a mail; unless ItemSend cancels, it is dated and moved to Sent Items.</summary>
        Public Sub SendItem(item As MailItem)
            Dim cancel As Boolean
            RaiseEvent ItemSend(item, cancel)
            If cancel Then Return
            item.Close(OlInspectorClose.olDiscard)
            item.SentOn = Now
            item.MoveTo(mailbox.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        Friend Sub RaiseStartup()
            RaiseEvent Startup()
        End Sub

        ''' <summary>Host side: the program is closing.</summary>
        Public Sub RaiseQuit()
            RaiseEvent Quit()
        End Sub
    End Class

    Public Interface _NameSpace
        Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
    End Interface

    ''' <summary>The mailbox: its stores (Folders), default folders and categories.</summary>
    Public Class [NameSpace]
        Implements _NameSpace
        Private Shared ReadOnly DefaultNames As New Dictionary(Of OlDefaultFolders, String) From {
            {OlDefaultFolders.olFolderInbox, "Inbox"}, {OlDefaultFolders.olFolderSentMail, "Sent Items"},
            {OlDefaultFolders.olFolderOutbox, "Outbox"}, {OlDefaultFolders.olFolderDrafts, "Drafts"},
            {OlDefaultFolders.olFolderDeletedItems, "Deleted Items"}, {OlDefaultFolders.olFolderContacts, "Contacts"}}
        Public ReadOnly Property Folders As Folders
        Public ReadOnly Property Categories As New Categories()

        Friend Sub New()
            Folders = New Folders(Me)
        End Sub

        ''' <summary>The default folders live in the first store; missing ones are made.</summary>
        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder Implements _NameSpace.GetDefaultFolder
            Dim store = Folders(1)
            Dim name = DefaultNames(FolderType)
            If Not store.Folders.List.Any(Function(f) f.Name = name) Then store.Folders.Add(name)
            Return store.Folders(name)
        End Function

        ''' <summary>The underlying session, as Redemption's RDOSession takes it.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Adds a (new, empty) store named after the file.</summary>
        Public Sub AddStore(Store As Object)
            ' Only the file name is used and no file is opened or created, unlike Outlook, which
            ' opens the data file at that path or creates it there.
            Folders.Add(Path.GetFileNameWithoutExtension(CStr(Store)))
        End Sub

        Friend Function GetItemFromID(EntryID As String) As OutlookItem
            Dim found = Folders.List.SelectMany(Function(f) f.AllItems()).FirstOrDefault(Function(i) i.EntryID = EntryID)
            If found Is Nothing Then Throw New ArgumentException("No item with EntryID " & EntryID)
            Return found
        End Function
    End Class

    Public Class Category
        Public ReadOnly Property Name As String
        Public ReadOnly Property Color As Integer

        Friend Sub New(name As String, color As Integer)
            Me.Name = name
            Me.Color = color
        End Sub
    End Class

    Public Class Categories
        Inherits HostCollection(Of Category)
    End Class

    Public Class MAPIFolder
        Implements Redemption.RDOFolder
        Friend ReadOnly Siblings As Folders
        Public Property Name As String
        Public Property Description As String = ""
        Public Property WebViewURL As String = ""
        Public Property DefaultMessageClass As String = "IPM.Note"
        Public ReadOnly Property EntryID As String = OutlookItem.NewEntryID()
        Public ReadOnly Property Items As Items Implements Redemption.RDOFolder.Items
        Public ReadOnly Property Folders As Folders

        Friend Sub New(siblings As Folders, name As String)
            Me.Siblings = siblings
            Me.Name = name
            Items = New Items(Me)
            Folders = New Folders(Me)
        End Sub

        ''' <summary>The folder above, or the NameSpace for a store.</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return Siblings.Owner
            End Get
        End Property

        Friend Function AllItems() As IEnumerable(Of OutlookItem)
            Return Items.List.Cast(Of OutlookItem)().Concat(Folders.List.SelectMany(Function(f) f.AllItems()))
        End Function
    End Class

    Public Class Folders
        Inherits HostCollection(Of MAPIFolder)
        Friend ReadOnly Owner As Object
        Public Event FolderChange(Folder As MAPIFolder)

        Friend Sub New(owner As Object)
            Me.Owner = owner
        End Sub

        ''' <summary>
        ''' Type is ignored, and a second folder with an existing name is added beside the first.
        ''' Outlook uses Type for the new folder's kind and raises an error on a duplicate name.
        ''' </summary>
        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            Dim folder As New MAPIFolder(Me, Name)
            List.Add(folder)
            Return folder
        End Function

        Public Function GetLast() As MAPIFolder
            Return List.LastOrDefault()
        End Function

        Friend Sub RaiseFolderChange(folder As MAPIFolder)
            RaiseEvent FolderChange(folder)
        End Sub

        Protected Overrides Function KeyOf(x As MAPIFolder) As String
            Return x.Name
        End Function
    End Class

    Public Class Items
        Inherits HostCollection(Of Object)
        Private ReadOnly folder As MAPIFolder

        Friend Sub New(folder As MAPIFolder)
            Me.folder = folder
        End Sub

        ''' <summary>A new item of the folder (an OlItemType or a message class); it is stored by its Save.</summary>
        Public Function Add(Optional Type As Object = Nothing) As Object
            Dim item = OutlookItem.Create(OutlookItem.ClassOf(Type))
            item.Parent = folder
            Return item
        End Function

        ''' <summary>The first item matching a filter of the form [Property]='value' (case-insensitive), or Nothing.</summary>
        Public Function Find(Filter As String) As Object
            ' A quoted value holds an apostrophe as two, as in the mail client's filters.
            Dim m = Regex.Match(Filter, "^\s*\[(\w+)\]\s*=\s*'((?:[^']|'')*)'\s*$")
            ' Only a single [Property]='value' test is understood, and anything else throws.
            ' Outlook's Find accepts full Jet or DASL filters with comparison operators and
            ' And/Or.
            If Not m.Success Then Throw New ArgumentException("Unsupported filter: " & Filter)
            Return List.FirstOrDefault(Function(i)
                                           Dim p = i.GetType().GetProperty(m.Groups(1).Value, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                                           Return p IsNot Nothing AndAlso String.Equals(CStr(p.GetValue(i)), m.Groups(2).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase)
                                       End Function)
        End Function
    End Class

    ''' <summary>The main window: its folder, selection and command bars.</summary>
    Public Class Explorer
        Public ReadOnly Property CurrentFolder As MAPIFolder
        Private ReadOnly selected As New List(Of Object)
        Public ReadOnly Property CommandBars As New CommandBars()
        Public Event SelectionChange()
        Public Event FolderSwitch()
        Public Event BeforeItemPaste(ByRef ClipboardContent As Object, Target As MAPIFolder, ByRef Cancel As Boolean)

        Friend Sub New(folder As MAPIFolder)
            _CurrentFolder = folder
        End Sub

        ''' <summary>A snapshot of the selected items.</summary>
        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(selected)
            End Get
        End Property

        Public Sub ClearSelection()
            selected.Clear()
            RaiseEvent SelectionChange()
        End Sub

        Public Sub AddToSelection(Item As Object)
            selected.Add(Item)
            RaiseEvent SelectionChange()
        End Sub

        ''' <summary>Host side: the user selected these items.</summary>
        Public Sub SelectItems(items As IEnumerable)
            selected.Clear()
            selected.AddRange(items.Cast(Of Object)())
            RaiseEvent SelectionChange()
        End Sub

        ''' <summary>Host side: the user opened another folder.</summary>
        Public Sub SwitchFolder(folder As MAPIFolder)
            _CurrentFolder = folder
            RaiseEvent FolderSwitch()
        End Sub

        ''' <summary>Host side: the user pasted (or dropped) items on a folder: unless BeforeItemPaste cancels,
        ''' they are copied there, the copies selected, and the folder's parent reports the change.</summary>
        Public Sub PasteItems(items As IEnumerable, target As MAPIFolder)
            Dim content As Object = New Selection(items)
            Dim cancel As Boolean
            RaiseEvent BeforeItemPaste(content, target, cancel)
            If cancel Then Return
            SelectItems(items.Cast(Of OutlookItem)().Select(Function(i) i.CopyTo(target)).ToList())
            target.Siblings.RaiseFolderChange(target)
        End Sub

        Public Overrides Function ToString() As String
            Return "Microsoft.Office.Interop.Outlook.ExplorerClass"
        End Function
    End Class

    Public Class Explorers
        Inherits HostCollection(Of Explorer)
    End Class

    ''' <summary>An item's own window.</summary>
    Public Class Inspector
        Public ReadOnly Property CurrentItem As Object
        Public ReadOnly Property CommandBars As New CommandBars()

        Friend Sub New(item As Object)
            CurrentItem = item
        End Sub

        Public Sub Close(SaveMode As OlInspectorClose)
            CType(CurrentItem, OutlookItem).Close(SaveMode)
        End Sub
    End Class

    Public Class Inspectors
        Inherits HostCollection(Of Inspector)
        Public Event NewInspector(Inspector As Inspector)

        Friend Sub RaiseNewInspector(window As Inspector)
            RaiseEvent NewInspector(window)
        End Sub
    End Class

    Public Class Selection
        Inherits HostCollection(Of Object)

        Friend Sub New(items As IEnumerable)
            List.AddRange(items.Cast(Of Object)())
        End Sub
    End Class

    Public Class FormDescription
        Public Property Comment As String = ""
    End Class

    ''' <summary>What every Outlook item has: its class, folder, subject, body, categories and attachments.</summary>
    Public MustInherit Class OutlookItem
        Implements Redemption.RDOMail
        Public Property MessageClass As String
        Public ReadOnly Property EntryID As String = ""
        Public Property Subject As String = "" Implements Redemption.RDOMail.Subject
        Public Property Body As String = ""
        Public Property Categories As String = ""
        Public ReadOnly Property FormDescription As New FormDescription()
        Public ReadOnly Property Attachments As Attachments
        Private folder As MAPIFolder

        Public Property Parent As MAPIFolder
            Get
                Return folder
            End Get
            Friend Set(value As MAPIFolder)
                folder = value
            End Set
        End Property

        Protected Sub New()
            Attachments = New Attachments(Me)
        End Sub

        Friend Shared Function NewEntryID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        Friend Shared Function ClassOf(type As Object) As String
            If TypeOf type Is String Then Return CStr(type)
            Return If(CType(type, OlItemType) = OlItemType.olTaskItem, "IPM.Task", "IPM.Note")
        End Function

        Friend Shared Function Create(messageClass As String) As OutlookItem
            Dim item As OutlookItem
            If messageClass = "IPM.Contact" Then
                item = New ContactItem()
            ElseIf messageClass.StartsWith("IPM.Document") Then
                item = New DocumentItem()
            ElseIf messageClass = "IPM.Task" Then
                item = New TaskItem()
            Else
                item = New MailItem()
            End If
            item.MessageClass = messageClass
            Return item
        End Function

        ''' <summary>Stores the item in its folder (Drafts for an item made by CreateItem).</summary>
        Public Sub Save()
            If Parent Is Nothing Then Parent = Application.Running.Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
            If Not Parent.Items.List.Contains(Me) Then Parent.Items.List.Add(Me)
            If EntryID = "" Then _EntryID = NewEntryID()
        End Sub

        ''' <summary>Moves the item to Deleted Items; deleting it there removes it for good.</summary>
        Public Sub Delete()
            Dim bin = Application.Running.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If Parent Is bin Then DeleteFromStore(0) Else MoveTo(bin)
        End Sub

        ''' <summary>Redemption's delete (soft or hard): the item leaves the store without passing Deleted Items.</summary>
        Private Sub DeleteFromStore(DeleteFlags As Integer) Implements Redemption.RDOMail.Delete
            Parent?.Items.List.Remove(Me)
        End Sub

        ''' <summary>A saved copy in the same folder.</summary>
        Public Function Copy() As Object
            Return CopyTo(Parent)
        End Function

        Friend Function CopyTo(folder As MAPIFolder) As OutlookItem
            Dim twin = CType(MemberwiseClone(), OutlookItem)
            twin.Detach()
            twin._EntryID = ""
            twin.Parent = folder
            twin._FormDescription = New FormDescription() With {.Comment = FormDescription.Comment}
            twin._Attachments = New Attachments(twin)
            For Each a As Attachment In Attachments
                twin.Attachments.List.Add(a.CopyFor(twin))
            Next
            twin.Save()
            Return twin
        End Function

        ''' <summary>Gives a fresh copy its own state where the original's would be shared.</summary>
        Protected Overridable Sub Detach()
        End Sub

        Friend Sub MoveTo(folder As MAPIFolder)
            Parent?.Items.List.Remove(Me)
            Parent = folder
            Save()
        End Sub

        ''' <summary>Closes the item's windows, saving it first with olSave.</summary>
        Public Sub Close(SaveMode As OlInspectorClose)
            If SaveMode = OlInspectorClose.olSave Then Save()
            Application.Running.Inspectors.List.RemoveAll(Function(i) i.CurrentItem Is Me)
        End Sub

        ''' <summary>
        ''' Modal is ignored and the call returns at once, whereas Outlook with Modal set to True
        ''' blocks until the window closes.
        ''' </summary>
        Public Sub Display(Optional Modal As Object = Nothing)
            Application.Running.OpenInspector(Me)
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Private addressLines() As String = {"", "", "", ""}
        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property SentOn As Date
        Public Property ReceivedTime As Date
        Public Property FlagIcon As OlFlagIcon
        Public Event Open(ByRef Cancel As Boolean)

        ''' <summary>Whether the mail was sent (or received): it has a SentOn date.</summary>
        Public ReadOnly Property Sent As Boolean
            Get
                Return SentOn <> Nothing
            End Get
        End Property

        ''' <summary>The recipients' names ("; "-separated); set as "Name &lt;address&gt;; address; ...".</summary>
        Public Property [To] As String
            Get
                Return Names(1)
            End Get
            Set(value As String)
                addressLines(1) = value
            End Set
        End Property

        Public Property CC As String
            Get
                Return Names(2)
            End Get
            Set(value As String)
                addressLines(2) = value
            End Set
        End Property

        Public Property BCC As String
            Get
                Return Names(3)
            End Get
            Set(value As String)
                addressLines(3) = value
            End Set
        End Property

        ''' <summary>The recipients of one kind (1 To, 2 CC, 3 BCC) with their addresses, as they were set.</summary>
        Friend Function RecipientText(kind As Integer) As String
            Return addressLines(kind)
        End Function

        Friend Function Recipients(kind As Integer) As IEnumerable(Of Redemption.SafeRecipient)
            Return From part In addressLines(kind).Split(";"c) Where part.Trim() <> "" Select New Redemption.SafeRecipient(part.Trim())
        End Function

        Private Function Names(kind As Integer) As String
            Return String.Join("; ", Recipients(kind).Select(Function(r) r.Name))
        End Function

        ''' <summary>Raises Open; True when a handler cancelled it.</summary>
        Friend Function RaiseOpen() As Boolean
            Dim cancel As Boolean
            RaiseEvent Open(cancel)
            Return cancel
        End Function

        Protected Overrides Sub Detach()
            OpenEvent = Nothing
            addressLines = CType(addressLines.Clone(), String())
        End Sub
    End Class

    Public Class DocumentItem
        Inherits OutlookItem
    End Class

    Public Class TaskItem
        Inherits OutlookItem
    End Class

    Public Interface _ContactItem
        Property Email1Address As String
    End Interface

    Public Class ContactItem
        Inherits OutlookItem
        Implements _ContactItem
        Public Property Email1Address As String = "" Implements _ContactItem.Email1Address
    End Class

    Public Class Attachment
        Implements Redemption.Attachment
        Private ReadOnly content As Byte()
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property FileName As String Implements Redemption.Attachment.FileName
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Type As Integer Implements Redemption.Attachment.Type

        Friend Sub New(parent As OutlookItem, fileName As String, displayName As String, type As Integer, content As Byte())
            Me.Parent = parent
            Me.FileName = fileName
            Me.DisplayName = displayName
            Me.Type = type
            Me.content = content
        End Sub

        ''' <summary>The 1-based place among the item's attachments.</summary>
        Public ReadOnly Property Index As Integer Implements Redemption.Attachment.Index
            Get
                Return CType(Parent, OutlookItem).Attachments.List.IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>Where the attachment shows in the body: plain-text bodies show none inline.</summary>
        Public ReadOnly Property Position As Integer Implements Redemption.Attachment.Position
            Get
                Return 0
            End Get
        End Property

        Public Sub SaveAsFile(Path As String) Implements Redemption.Attachment.SaveAsFile
            File.WriteAllBytes(Path, content)
        End Sub

        Public Sub Delete()
            CType(Parent, OutlookItem).Attachments.List.Remove(Me)
        End Sub

        Friend Function CopyFor(item As OutlookItem) As Attachment
            Return New Attachment(item, FileName, DisplayName, Type, content)
        End Function
    End Class

    Public Class Attachments
        Inherits HostCollection(Of Attachment)
        Private ReadOnly owner As OutlookItem

        Friend Sub New(owner As OutlookItem)
            Me.owner = owner
        End Sub

        ''' <summary>Attaches a copy of the file Source (Type 1: by value).</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim name = Path.GetFileName(CStr(Source))
            ' Position is ignored, whereas Outlook uses it to place the attachment within the
            ' item's body.
            Dim attachment As New Attachment(owner, name, If(CStr(DisplayName), name), CInt(If(Type, 1)), File.ReadAllBytes(CStr(Source)))
            List.Add(attachment)
            Return attachment
        End Function

        Public Sub Remove(Index As Integer)
            List.RemoveAt(Index - 1)
        End Sub
    End Class

End Namespace
