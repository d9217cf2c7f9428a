' Stand-in for the mailbox a running Outlook has open: loads it from a folder into memory and writes
' single messages (Redemption's SafeMailItem.SaveAs) in the same plain text format.
'
' Mailbox folder format (stubs/mailbox/ is a sample):
'   <mailbox>/                  the store; its name is the folder's name
'     categories.txt            optional, one category a line: "Name: color number" (Outlook's color numbers)
'     Inbox/ Sent Items/ ...    mail folders, nested as deep as wanted; Inbox, Sent Items, Outbox, Drafts,
'                               Deleted Items and Contacts are made empty when missing
'       folder.txt              optional folder properties, e.g. "WebViewURL: openims://<dms folder id>"
'       <any name>/item.txt     one item per subfolder holding an item.txt; the other files beside it are
'                               its attachments, as they are
' item.txt: header lines "Property: value" naming the item's properties, an empty line, then the body:
'   MessageClass: IPM.Note      (default; IPM.Contact makes a contact, IPM.Document* a document)
'   SenderName: Klant BV
'   SenderEmailAddress: klant@example.com
'   To: Jan Jansen <jan@example.com>; other@example.com      (CC and BCC alike)
'   SentOn: 2024-05-13 09:12    ReceivedTime: 2024-05-13 09:13
'   Subject: ...                Categories: ...              Email1Address: ... (contacts)
' SaveAs adds one "Attachment: file name" line per attachment; reading skips those lines.
Imports System.IO

Namespace Microsoft.Office.Interop.Outlook

    Friend NotInheritable Class OutlookMailbox

        Friend Shared Function Load(dir As String) As [NameSpace]
            Dim session As New [NameSpace]()
            Dim store = session.Folders.Add(Path.GetFileName(Path.GetFullPath(dir).TrimEnd(Path.DirectorySeparatorChar)))
            LoadFolder(dir, store)
            For Each kind As OlDefaultFolders In [Enum].GetValues(GetType(OlDefaultFolders))
                session.GetDefaultFolder(kind)
            Next
            session.GetDefaultFolder(OlDefaultFolders.olFolderContacts).DefaultMessageClass = "IPM.Contact"
            Dim categories = Path.Combine(dir, "categories.txt")
            If File.Exists(categories) Then
                For Each header In Parse(categories, Nothing)
                    session.Categories.List.Add(New Category(header.Key, CInt(header.Value)))
                Next
            End If
            Return session
        End Function

        Private Shared Sub LoadFolder(dir As String, folder As MAPIFolder)
            Dim properties = Path.Combine(dir, "folder.txt")
            If File.Exists(properties) Then
                For Each header In Parse(properties, Nothing)
                    CallByName(folder, header.Key, CallType.Let, header.Value)
                Next
            End If
            For Each subDir In Directory.GetDirectories(dir).OrderBy(Function(d) d, StringComparer.Ordinal)
                Dim itemFile = Path.Combine(subDir, "item.txt")
                If File.Exists(itemFile) Then
                    Dim item = CType(folder.Items.Add(Parse(itemFile, Nothing).Where(Function(h) h.Key = "MessageClass").Select(Function(h) h.Value).DefaultIfEmpty("IPM.Note").First()), OutlookItem)
                    Read(itemFile, item)
                    For Each attachment In Directory.GetFiles(subDir).Where(Function(f) f <> itemFile).OrderBy(Function(f) f, StringComparer.Ordinal)
                        item.Attachments.Add(attachment)
                    Next
                    item.Save()
                Else
                    LoadFolder(subDir, folder.Folders.Add(Path.GetFileName(subDir)))
                End If
            Next
        End Sub

        ''' <summary>Sets the item's properties and body from an item file.</summary>
        Friend Shared Sub Read(file As String, item As OutlookItem)
            Dim body As String = ""
            For Each header In Parse(file, body).Where(Function(h) h.Key <> "Attachment")
                CallByName(item, header.Key, CallType.Let, header.Value)
            Next
            item.Body = body
        End Sub

        Friend Shared Sub Write(mail As MailItem, attachments As Attachments, file As String)
            Dim lines As New List(Of String) From {
                "MessageClass: " & mail.MessageClass,
                "SenderName: " & mail.SenderName,
                "SenderEmailAddress: " & mail.SenderEmailAddress,
                "To: " & mail.RecipientText(1),
                "CC: " & mail.RecipientText(2),
                "BCC: " & mail.RecipientText(3),
                "SentOn: " & mail.SentOn.ToString("yyyy-MM-dd HH:mm:ss"),
                "ReceivedTime: " & mail.ReceivedTime.ToString("yyyy-MM-dd HH:mm:ss"),
                "Subject: " & mail.Subject,
                "Categories: " & mail.Categories}
            lines.AddRange(From a As Attachment In attachments Select "Attachment: " & a.FileName)
            lines.Add("")
            lines.Add(mail.Body)
            IO.File.WriteAllLines(file, lines)
        End Sub

        ''' <summary>The header lines of a file ("Key: value", up to the first empty line) and the rest as body.</summary>
        Private Shared Function Parse(file As String, ByRef body As String) As List(Of KeyValuePair(Of String, String))
            Dim lines = IO.File.ReadAllLines(file)
            Dim count = Array.IndexOf(lines, "")
            If count < 0 Then count = lines.Length
            body = String.Join(vbCrLf, lines.Skip(count + 1))
            Return (From line In lines.Take(count) Let colon = line.IndexOf(":"c)
                    Select New KeyValuePair(Of String, String)(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())).ToList()
        End Function

    End Class

End Namespace
