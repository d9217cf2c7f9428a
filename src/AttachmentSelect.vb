' Shows an Outlook selection as a tree, with each plain mail item as a node and its attachments as
' child nodes, and lets the user pick one of them. setEmails builds the tree, giving every node a
' running integer Tag and storing the matching MailItem or Attachment under that key in
' allobjects. OK or a double-click reads the selected node back as a mail (image index 0) or an
' attachment (image index 1). The pick lands in resultemail or resultattachment for the caller to
' read after the form closes, and Cancel sets both to Nothing.
Imports Microsoft.Office.Interop.Outlook
Public Class AttachmentSelect
    Private toolkit As OpenIMSToolkit
    Private allattachments As Object()
    ''' <summary>
    ''' Maps each node's Tag integer to the MailItem or Attachment that the node stands for.
    ''' </summary>
    Private allobjects As New Hashtable
    ''' <summary>
    ''' A single OK click assigns at most one of resultattachment and resultemail.
    ''' </summary>
    Public resultattachment As Attachment
    Public resultemail As MailItem
    Private selection As Selection
    ' Logging
    Private Log As New AddinLog

    Public Sub New(ByRef tk As OpenIMSToolkit)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("AttachmentSelect: Start new")
        ' Add any initialization after the InitializeComponent() call.
        ilTypes.Images.SetKeyName(0, "email.gif")
        ilTypes.Images.SetKeyName(1, "attachment.gif")

        toolkit = tk
        Me.Text = tk.ML("Selecteer e-mail of bijlage", "Select email or attachment")
        Log.WriteToLogExtra("AttachmentSelect: Stop new AttachmentSelect")
    End Sub

    Private Sub AttachmentSelect_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log.WriteToLogExtra("AttachmentSelect: Start AttachmentSelect_Load")
        lblDescription.Text = toolkit.ML("Selecteer de bijlage welke u in het DMS wilt zetten.", "Select the attachment to upload to the DMS")
        btnOk.Text = toolkit.ML("Ok", "Ok")
        btnCancel.Text = toolkit.ML("Annuleren", "Cancel")
        Log.WriteToLogExtra("AttachmentSelect: Stop AttachmentSelect_Load")
    End Sub
    Public Sub setEmails(selection As Selection)
        Log.WriteToLogExtra("AttachmentSelect: Start setEmails")
        lstEmailAttachments.Nodes.Clear()
        Me.selection = selection
        ' Mails and attachments share one counter, so a first mail with two attachments takes tags
        ' 0, 1 and 2, and the next mail takes 3.
        Dim tagIndex As Integer = 0
        Try
            For Each item As Object In selection
                Dim mail As MailItem = TryCast(item, MailItem)
                ' TryCast yields Nothing for items that are not a MailItem, so those items are
                ' skipped, as are mail items with any message class other than "IPM.Note".
                If mail IsNot Nothing AndAlso mail.MessageClass = "IPM.Note" Then
                    Dim mailNode = lstEmailAttachments.Nodes.Add(mail.Subject)
                    mailNode.Tag = tagIndex
                    mailNode.ImageIndex = 0
                    mailNode.SelectedImageIndex = 0
                    allobjects.Add(tagIndex, mail)
                    tagIndex = tagIndex + 1
                    For Each att As Attachment In mail.Attachments
                        Dim attNode = mailNode.Nodes.Add(att.DisplayName)
                        attNode.Tag = tagIndex
                        attNode.ImageIndex = 1
                        attNode.SelectedImageIndex = 1
                        allobjects.Add(tagIndex, att)
                        tagIndex = tagIndex + 1
                    Next

                End If
            Next
            lstEmailAttachments.ExpandAll()
        Catch ex As System.Exception

        End Try
        Log.WriteToLogExtra("AttachmentSelect: Stop setEmails")
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Log.WriteToLogExtra("AttachmentSelect: Start btnOk_Click")
        If lstEmailAttachments.SelectedNode IsNot Nothing Then
            Dim sel = lstEmailAttachments.SelectedNode
            ' The image index decides which type the stored object is cast to; a node with any
            ' other index sets no result, but the form still closes.
            If sel.ImageIndex = 0 Then
                resultemail = CType(allobjects(sel.Tag), MailItem)
            ElseIf sel.ImageIndex = 1 Then
                resultattachment = CType(allobjects(sel.Tag), Attachment)
            End If
            ' The form closes only when a node is selected, so with nothing selected the dialog
            ' stays open.
            Me.Close()
        End If
        Log.WriteToLogExtra("AttachmentSelect: Stop btnOk_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("AttachmentSelect: Start btnCancel_Click")
        resultattachment = Nothing
        resultemail = Nothing
        Me.Close()
        Log.WriteToLogExtra("AttachmentSelect: Stop btnCancel_Click")
    End Sub

    Private Sub lstAttachments_DoubleClick(sender As Object, e As System.EventArgs) Handles lstAttachments.DoubleClick
        btnOk_Click(sender, e)
        Log.WriteToLogExtra("AttachmentSelect: Called lstAttachments_DoubleClick")
    End Sub

    Private Sub lstEmailAttachments_DoubleClick(sender As Object, e As System.EventArgs) Handles lstEmailAttachments.DoubleClick
        ' A double-click on the tree does the same as pressing OK.
        btnOk_Click(sender, e)
        Log.WriteToLogExtra("AttachmentSelect: Called lstEmailAttachments_DoubleClick")
    End Sub
End Class
