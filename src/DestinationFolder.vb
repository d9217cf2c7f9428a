Imports System.Xml
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Lets the user pick a DMS folder (a recent folder or one from the favourites tree), what to
''' store (toDMS.indexMode) and which attachments under which names, then hands the upload to
''' toDMS: UploadSelectedMailsTo for a selection, UploadEmail for one mail being sent.
''' </summary>
Public Class DestinationFolder
    Private toolkit As OpenIMSToolkit
    Public addin As ThisAddIn
    Private selection As Outlook.Selection
    Private email As Outlook.MailItem
    ''' <summary>
    ''' Folder ids of the lstRecentFolders items, in the same order.
    ''' </summary>
    Private recentIds As New List(Of String)
    Private selectedFolder As String = ""
    ''' <summary>
    ''' One entry per clbAttachments item, in the same order, keyed the way
    ''' toDMS.UploadSelectedMailsTo looks attachments up.
    ''' </summary>
    Private attachments As New List(Of ThisAttachment)
    ' Logging
    Private Log As New AddinLog

    Public Sub New(ByRef tk As OpenIMSToolkit)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("DestinationFolder: Start new")
        toolkit = tk
        Me.Text = tk.ML("Plaats in DMS-map", "Save to DMS folder")
        Log.WriteToLogExtra("DestinationFolder: Stop new")
    End Sub

    Private Sub DestinationFolder_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log.WriteToLogExtra("DestinationFolder: Start DestinationFolder_Load")
        lblRecent.Text = toolkit.ML("Recente mappen", "Recent folders")
        lblFavorites.Text = toolkit.ML("Favorieten", "Favorites")
        lblSelected.Text = toolkit.ML("Kies een map.", "Choose a folder.")
        lblNewFolder.Text = toolkit.ML("Nieuwe submap", "New subfolder")
        btnNewFolder.Text = toolkit.ML("Toevoegen", "Add")
        lblMode.Text = toolkit.ML("Opslaan", "Store")
        grpAttachments.Text = toolkit.ML("Bijlagen", "Attachments")
        lblAttachmentName.Text = toolkit.ML("Naam in het DMS", "Name in the DMS")
        lblCategory.Text = toolkit.ML("Categorie", "Category")
        btnOk.Text = toolkit.ML("Ok", "Ok")
        btnCancel.Text = toolkit.ML("Annuleren", "Cancel")
        fillModes(toolkit, cboMode)
        Try
            loadFavorites(toolkit, tvFolders)
        Catch ex As System.Exception
            Log.WriteToLog(ex)
        End Try
        DestinationOnMetadata.addFields(pnlFields, addin.getMetadataFields())
        cboCategory.Items.Add("")
        For Each category As String In Split(addin.getCategoryList() & "", ",")
            If category.Trim <> "" Then cboCategory.Items.Add(category.Trim)
        Next
        lblCategory.Visible = cboCategory.Items.Count > 1
        cboCategory.Visible = lblCategory.Visible
        Log.WriteToLogExtra("DestinationFolder: Stop DestinationFolder_Load")
    End Sub

    ''' <summary>
    ''' Fills the recent folders (outlook_get_recent_folders, flat folder XML). Throws with a message
    ''' for the caller to show when the server gives no folder list.
    ''' </summary>
    Public Sub updateRecentFolders2()
        Log.WriteToLogExtra("DestinationFolder: Start updateRecentFolders2")
        Dim folders As XmlElement = postForXml(toolkit, "command=outlook_get_recent_folders")
        lstRecentFolders.Items.Clear()
        recentIds.Clear()
        For Each folder As XmlElement In folders.SelectNodes("folder")
            recentIds.Add(folder.GetAttribute("id"))
            lstRecentFolders.Items.Add(folder.GetAttribute("name"))
        Next
        Log.WriteToLogExtra("DestinationFolder: Stop updateRecentFolders2")
    End Sub

    ''' <summary>
    ''' Lists the attachments of the selection's mails. The key is the one toDMS builds: the item's
    ''' position in the selection (every item counts), the file name and the attachment index.
    ''' </summary>
    Public Sub setSelection(ByVal selection As Outlook.Selection)
        Log.WriteToLogExtra("DestinationFolder: Start setSelection")
        Me.selection = selection
        Dim msgCount As Integer = 0
        For Each item As Object In selection
            msgCount = msgCount + 1
            If item.MessageClass = "IPM.Note" Then
                For Each att As Outlook.Attachment In item.Attachments
                    Dim a As New ThisAttachment
                    a.Key = msgCount & att.FileName & att.Index.ToString
                    a.Name = att.FileName
                    a.FileName = att.FileName
                    attachments.Add(a)
                    clbAttachments.Items.Add(a.Name, addin.AttachmentsCheckedByDefault)
                Next
            End If
        Next
        Log.WriteToLogExtra("DestinationFolder: Stop setSelection")
    End Sub

    ''' <summary>
    ''' One mail being sent. UploadEmail takes all its attachments, so there is no attachment choice.
    ''' </summary>
    Public Sub setEmail(ByVal item As Outlook.MailItem)
        Log.WriteToLogExtra("DestinationFolder: Start setEmail")
        email = item
        grpAttachments.Visible = False
        Log.WriteToLogExtra("DestinationFolder: Stop setEmail")
    End Sub

    ''' <summary>
    ''' The choices in toDMS.indexMode order.
    ''' </summary>
    Friend Shared Sub fillModes(ByVal tk As OpenIMSToolkit, ByVal modes As ComboBox)
        modes.Items.AddRange(New String() {tk.ML("E-mail (met bijlagen)", "E-mail (with attachments)"),
                                           tk.ML("E-mail, en het origineel verwijderen", "E-mail, and delete the original"),
                                           tk.ML("Alleen de bijlagen", "Attachments only"),
                                           tk.ML("E-mail en bijlagen apart", "E-mail and attachments separately"),
                                           tk.ML("E-mail zonder bijlagen", "E-mail without attachments")})
        modes.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Posts params and returns the root element of the XML reply. A reply that is no XML (an
    ''' error text) becomes the message of the exception thrown.
    ''' </summary>
    Friend Shared Function postForXml(ByVal tk As OpenIMSToolkit, ByVal params As String) As XmlElement
        Dim reply As String = tk.postData(params, "")
        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.LoadXml(reply)
        Catch ex As XmlException
            Throw New System.Exception(tk.ML("Onverwacht antwoord van de server: ", "Unexpected reply from the server: ") & reply)
        End Try
        Return xmlDoc.DocumentElement
    End Function

    ''' <summary>
    ''' The user's favourites ("name,id,name,id") become root nodes. A node's Name is the folder id;
    ''' its placeholder child (no Name) is replaced by the subfolders when it is expanded.
    ''' </summary>
    Friend Shared Sub loadFavorites(ByVal tk As OpenIMSToolkit, ByVal tree As TreeView)
        tree.Nodes.Clear()
        Dim favorites() As String = tk.postData("command=outlook_get_user_favorites", "").Split(","c)
        For i As Integer = 0 To favorites.Length - 2 Step 2
            tree.Nodes.Add(favorites(i + 1), favorites(i)).Nodes.Add("")
        Next
    End Sub

    ''' <summary>
    ''' Call on expanding: outlook_get_casetree_singlelevel gives the folder with its subfolders. A
    ''' subfolder id with "root" after its 34 characters has subfolders of its own, loaded in turn.
    ''' </summary>
    Friend Shared Sub loadSubfolders(ByVal tk As OpenIMSToolkit, ByVal node As TreeNode)
        If node.Nodes.Count = 1 AndAlso node.Nodes(0).Name = "" Then
            node.Nodes.Clear()
            Try
                For Each folder As XmlElement In postForXml(tk, "command=outlook_get_casetree_singlelevel&case=" & node.Name).SelectNodes("folder/folder")
                    Dim id As String = folder.GetAttribute("id")
                    Dim subfolder As TreeNode = node.Nodes.Add(Strings.Left(id, 34), folder.GetAttribute("name"))
                    If Mid(id, 35) = "root" Then subfolder.Nodes.Add("")
                Next
            Catch ex As System.Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub chooseFolder(ByVal id As String, ByVal name As String)
        selectedFolder = id
        lblSelected.Text = toolkit.ML("Gekozen map: ", "Chosen folder: ") & name
    End Sub

    Private Sub lstRecentFolders_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstRecentFolders.SelectedIndexChanged
        If lstRecentFolders.SelectedIndex >= 0 Then chooseFolder(recentIds(lstRecentFolders.SelectedIndex), lstRecentFolders.SelectedItem)
    End Sub

    Private Sub tvFolders_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles tvFolders.AfterSelect
        chooseFolder(e.Node.Name, e.Node.Text)
    End Sub

    Private Sub tvFolders_BeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFolders.BeforeExpand
        loadSubfolders(toolkit, e.Node)
    End Sub

    ''' <summary>
    ''' Adds a subfolder to the chosen folder when the user has the rights; the new folder heads the
    ''' recent list and becomes the chosen one.
    ''' </summary>
    Private Sub btnNewFolder_Click(sender As System.Object, e As System.EventArgs) Handles btnNewFolder.Click
        Log.WriteToLogExtra("DestinationFolder: Start btnNewFolder_Click")
        Dim name As String = txtNewFolder.Text.Trim
        If selectedFolder = "" Or name = "" Then
            MsgBox(toolkit.ML("Kies een map en geef de naam van de nieuwe submap.", "Choose a folder and enter the name of the new subfolder."))
        ElseIf addin.checkFolderRights(selectedFolder) <> "allow" Then
            MsgBox(toolkit.ML("U mag in deze map geen submap maken.", "You may not add a subfolder to this folder."))
        Else
            Dim r As String = addin.addDmsFolder(selectedFolder, name, name).Trim
            If r.StartsWith("ok:") Then
                recentIds.Insert(0, Mid(r, 4))
                lstRecentFolders.Items.Insert(0, name)
                lstRecentFolders.SelectedIndex = 0
                txtNewFolder.Text = ""
            Else
                MsgBox(r)
            End If
        End If
        Log.WriteToLogExtra("DestinationFolder: Stop btnNewFolder_Click")
    End Sub

    Private Sub clbAttachments_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles clbAttachments.SelectedIndexChanged
        If clbAttachments.SelectedIndex >= 0 Then txtAttachmentName.Text = attachments(clbAttachments.SelectedIndex).Name
    End Sub

    Private Sub txtAttachmentName_TextChanged(sender As Object, e As System.EventArgs) Handles txtAttachmentName.TextChanged
        Dim i As Integer = clbAttachments.SelectedIndex
        If i >= 0 AndAlso attachments(i).Name <> txtAttachmentName.Text Then
            attachments(i).Name = txtAttachmentName.Text
            Dim isChecked As Boolean = clbAttachments.GetItemChecked(i)
            clbAttachments.Items(i) = txtAttachmentName.Text
            clbAttachments.SetItemChecked(i, isChecked)
        End If
    End Sub

    ''' <summary>
    ''' Every listed attachment goes into the checkedlist; an unchecked one with an empty Name, which
    ''' toDMS skips. The metadata fields and the category are the attachments' custom fields.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Log.WriteToLogExtra("DestinationFolder: Start btnOk_Click")
        If selectedFolder = "" Then
            MsgBox(toolkit.ML("Kies een map.", "Choose a folder."))
        Else
            Dim td As New toDMS
            td.saveTo = selectedFolder
            td.indexMode = cboMode.SelectedIndex
            If email IsNot Nothing Then
                toolkit.startThread(td.getThread1email2(email.Subject, email, 4, toolkit))
            Else
                Dim names As New List(Of String)
                Dim values As New List(Of String)
                For Each field As DictionaryEntry In DestinationOnMetadata.readFields(pnlFields)
                    names.Add(field.Key)
                    values.Add(field.Value)
                Next
                If cboCategory.Text <> "" Then
                    names.Add("CATEGORY")
                    values.Add(cboCategory.Text)
                End If
                For i As Integer = 0 To attachments.Count - 1
                    If Not clbAttachments.GetItemChecked(i) Then attachments(i).Name = ""
                    attachments(i).CustomFieldNames = String.Join(",", names)
                    attachments(i).CustomFieldValues = String.Join(",", values)
                Next
                toolkit.startThread(td.getThread(selection, 4, toolkit, attachments))
            End If
            Me.Close()
        End If
        Log.WriteToLogExtra("DestinationFolder: Stop btnOk_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("DestinationFolder: Called btnCancel_Click")
        Me.Close()
    End Sub
End Class
