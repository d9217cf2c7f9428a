' Stand-in for the Redemption library (safe access to Outlook items): SafeMailItem wraps an item of the
' in-memory mailbox of Outlook.vb; RDOSession reaches that mailbox's folders and items. Its attachments,
' folders and mails are the Outlook ones, so either library's type fits them.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderDrafts = 16
    End Enum

    Public Interface Attachment
        ReadOnly Property Position As Integer
        ReadOnly Property FileName As String
        ReadOnly Property Index As Integer
        ReadOnly Property Type As Integer
        Sub SaveAsFile(Path As String)
    End Interface

    Public Interface RDOFolder
        ReadOnly Property Items As Outlook.Items
    End Interface

    Public Interface RDOMail
        Property Subject As String
        Sub Delete(DeleteFlags As Integer)
    End Interface

    Public Class AddressEntry
        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String

        Friend Sub New(name As String, address As String)
            Me.Name = name
            Me.Address = address
        End Sub

        Public ReadOnly Property SMTPAddress As String
            Get
                Return Address
            End Get
        End Property
    End Class

    ''' <summary>One recipient, from "Name &lt;address&gt;" or a bare name or address (then both are that text).</summary>
    Public Class SafeRecipient
        Public ReadOnly Property AddressEntry As AddressEntry

        Friend Sub New(text As String)
            Dim m = Regex.Match(text, "^(.*?)\s*<([^>]*)>$")
            AddressEntry = If(m.Success, New AddressEntry(m.Groups(1).Value, m.Groups(2).Value), New AddressEntry(text, text))
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return AddressEntry.Name
            End Get
        End Property
    End Class

    Public Class SafeRecipients
        Inherits HostCollection(Of SafeRecipient)
    End Class

    ''' <summary>Wraps an Outlook item. Its Attachments are a working copy: Remove leaves the item alone
    ''' until Save.</summary>
    Public Class SafeMailItem
        Private wrapped As Outlook.OutlookItem
        Private attachmentView As Outlook.Attachments
        Public Property BodyFormat As Outlook.OlBodyFormat = Outlook.OlBodyFormat.olFormatPlain

        Public Property Item As Object
            Get
                Return wrapped
            End Get
            Set(value As Object)
                wrapped = CType(value, Outlook.OutlookItem)
                attachmentView = New Outlook.Attachments(wrapped)
                attachmentView.List.AddRange(wrapped.Attachments.List)
            End Set
        End Property

        Private ReadOnly Property Mail As Outlook.MailItem
            Get
                Return CType(wrapped, Outlook.MailItem)
            End Get
        End Property

        Public ReadOnly Property Sender As AddressEntry
            Get
                Return New AddressEntry(Mail.SenderName, Mail.SenderEmailAddress)
            End Get
        End Property

        Public Property Subject As String
            Get
                Return wrapped.Subject
            End Get
            Set(value As String)
                wrapped.Subject = value
            End Set
        End Property

        Public ReadOnly Property Body As String
            Get
                Return wrapped.Body
            End Get
        End Property

        Public ReadOnly Property Categories As String
            Get
                Return wrapped.Categories
            End Get
        End Property

        Public ReadOnly Property FormDescription As Outlook.FormDescription
            Get
                Return wrapped.FormDescription
            End Get
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return Mail.To
            End Get
        End Property

        Public ReadOnly Property CC As String
            Get
                Return Mail.CC
            End Get
        End Property

        Public ReadOnly Property BCC As String
            Get
                Return Mail.BCC
            End Get
        End Property

        Public ReadOnly Property SentOn As Date
            Get
                Return Mail.SentOn
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return Mail.ReceivedTime
            End Get
        End Property

        Public ReadOnly Property Recipients As SafeRecipients
            Get
                Dim all As New SafeRecipients()
                For kind = 1 To 3
                    all.List.AddRange(Mail.Recipients(kind))
                Next
                Return all
            End Get
        End Property

        Public ReadOnly Property Attachments As Outlook.Attachments
            Get
                Return attachmentView
            End Get
        End Property

        ''' <summary>Writes the message as a plain text file in the mailbox's item format (see Mailbox.vb).</summary>
        Public Sub SaveAs(Path As String, Type As Object)
            Outlook.OutlookMailbox.Write(Mail, attachmentView, Path)
        End Sub

        ''' <summary>Reads a message file in the mailbox's item format into the item.</summary>
        Public Sub Import(Path As String, Type As Integer)
            Outlook.OutlookMailbox.Read(Path, wrapped)
        End Sub

        ''' <summary>Stores the working attachments in the item, then saves it.</summary>
        Public Sub Save()
            wrapped.Attachments.List.Clear()
            wrapped.Attachments.List.AddRange(attachmentView.List)
            wrapped.Save()
        End Sub

        Public Sub Display()
            wrapped.Display()
        End Sub
    End Class

    ''' <summary>A session over the Outlook session given as MAPIOBJECT.</summary>
    Public Class RDOSession
        Public Property MAPIOBJECT As Object

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            Return CType(MAPIOBJECT, Outlook.NameSpace).GetDefaultFolder(CType(FolderType, Outlook.OlDefaultFolders))
        End Function

        Public Function GetMessageFromID(EntryIDMessage As String) As RDOMail
            Return CType(MAPIOBJECT, Outlook.NameSpace).GetItemFromID(EntryIDMessage)
        End Function
    End Class

End Namespace
