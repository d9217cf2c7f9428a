' Stand-in for the mail client's window of one mail (Outlook's inspector): a read window for a mail that was sent or
' received, a compose window (with Send) for one not sent yet. Shows the mail's fields and attachments, the add-in's
' inspector command bars and its ribbon ("Microsoft.Outlook.Mail.Read" or "Microsoft.Outlook.Mail.Compose"), and
' follows changes the add-in makes to the mail; an attachment dragged out gives the drop a "FileGroupDescriptor".
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Outlook = Microsoft.Office.Interop.Outlook

Class ItemWindow
    Inherits Form
    ReadOnly inspector As Outlook.Inspector
    ReadOnly mail As Outlook.MailItem
    ReadOnly fields As New Dictionary(Of String, TextBox)
    ReadOnly attachmentList As New ListView With {.Dock = DockStyle.Bottom, .Height = 70, .View = View.List}
    ReadOnly ribbonBar As RibbonBar
    ReadOnly bars As CommandBarStrip
    WithEvents timer As New Timer With {.Interval = 1000, .Enabled = True}
    Dim loading As Boolean

    Sub New(inspector As Outlook.Inspector)
        Me.inspector = inspector
        mail = inspector.CurrentItem
        Dim compose = Not mail.Sent
        Size = New Size(760, 560)
        Dim bodyBox As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .ReadOnly = Not compose}
        Controls.Add(bodyBox)
        AddField("Body", bodyBox, compose)
        Controls.Add(attachmentList)
        For Each field In {"Subject", "CC", "To", "SenderName"}
            If compose AndAlso field = "SenderName" Then Continue For
            Dim row As New Panel With {.Dock = DockStyle.Top, .Height = 24}
            Dim box As New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = Not compose}
            row.Controls.Add(box)
            row.Controls.Add(New Label With {.Text = If(field = "SenderName", "From", field), .Dock = DockStyle.Left, .Width = 70})
            Controls.Add(row)
            AddField(field, box, compose)
        Next
        Dim hostBar As New ToolStrip With {.Visible = compose}
        hostBar.Items.Add("Send", Nothing, Sub() Send())
        ribbonBar = New RibbonBar(If(compose, "Microsoft.Outlook.Mail.Compose", "Microsoft.Outlook.Mail.Read"), inspector)
        bars = New CommandBarStrip(inspector.CommandBars)
        Controls.AddRange({bars, ribbonBar, hostBar})
        AddHandler attachmentList.ItemDrag, AddressOf Attachment_ItemDrag
        ShowItem()
    End Sub

    ' A compose window writes what is typed into the mail at once.
    Sub AddField(name As String, box As TextBox, compose As Boolean)
        fields(name) = box
        If compose Then AddHandler box.TextChanged, Sub() If Not loading Then CallByName(mail, name, CallType.Let, box.Text)
    End Sub

    ' Closes when the inspector was closed; else shows the mail as it is now.
    Sub ShowItem()
        If Not IsOpen(inspector) Then
            Close()
            Return
        End If
        loading = True
        For Each field In fields
            Dim value = CStr(CallByName(mail, field.Key, CallType.Get))
            If field.Value.Text.Replace(vbCr, "") <> value.Replace(vbCr, "") Then field.Value.Text = value
        Next
        loading = False
        Text = mail.Subject
        Dim names = Enumerable.Range(1, mail.Attachments.Count).Select(Function(i) mail.Attachments(i).FileName).ToList()
        If Not names.SequenceEqual(attachmentList.Items.Cast(Of ListViewItem).Select(Function(r) r.Text)) Then
            attachmentList.Items.Clear()
            For Each fileName In names
                attachmentList.Items.Add(fileName)
            Next
        End If
        bars.UpdateButtons()
    End Sub

    Sub Send()
        App.SendItem(mail)
        Close()
    End Sub

    ' The descriptor of one file as the client gives it: a 4-byte count (1), 72 bytes of fields, the file name.
    Sub Attachment_ItemDrag(sender As Object, e As ItemDragEventArgs)
        Dim descriptor(335) As Byte
        descriptor(0) = 1
        Dim name = System.Text.Encoding.GetEncoding(28591).GetBytes(CType(e.Item, ListViewItem).Text)
        Array.Copy(name, 0, descriptor, 76, Math.Min(name.Length, 259))
        Dim data As New DataObject
        data.SetData("FileGroupDescriptor", New MemoryStream(descriptor))
        attachmentList.DoDragDrop(data, DragDropEffects.Copy)
    End Sub

    Sub Timer_Tick() Handles timer.Tick
        ShowItem()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        timer.Stop()
        If IsOpen(inspector) Then inspector.Close(Outlook.OlInspectorClose.olDiscard)
        If Session.MainForm Is Nothing AndAlso App.Inspectors.Count = 0 Then Session.ExitThread()
        MyBase.OnFormClosed(e)
    End Sub
End Class
