Imports System.Xml
''' <summary>
''' Lets the user browse the DMS folders (favourites tree) and check documents of a folder; they
''' are attached to the mail of the active inspector.
''' </summary>
Public Class AddAttachments
    ''' <summary>
    ''' Shared toolkit handed to the constructor; it supplies the localized texts, the server posts
    ''' and the Outlook application.
    ''' </summary>
    Private toolkit As OpenIMSToolkit
    ''' <summary>
    ''' Document ids of the clbDocuments items, in the same order.
    ''' </summary>
    Private documentIds As New List(Of String)
    ' Logging
    Private Log As New AddinLog

    Public Sub New(ByRef tk As OpenIMSToolkit)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("AddAttachments: Start new")
        toolkit = tk
        Me.Text = tk.ML("Bijlagen uit het DMS toevoegen", "Add attachments from the DMS")
        Log.WriteToLogExtra("AddAttachments: Stop new")
    End Sub

    Private Sub AddAttachments_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log.WriteToLogExtra("AddAttachments: Start AddAttachments_Load")
        lblFolders.Text = toolkit.ML("Mappen", "Folders")
        lblDocuments.Text = toolkit.ML("Documenten", "Documents")
        btnAdd.Text = toolkit.ML("Toevoegen", "Add")
        btnCancel.Text = toolkit.ML("Annuleren", "Cancel")
        Try
            ' Clears the tree and adds one root per favourite; if the post fails the error is only
            ' logged and the tree stays empty.
            DestinationFolder.loadFavorites(toolkit, tvFolders)
        Catch ex As System.Exception
            Log.WriteToLog(ex)
        End Try
        Log.WriteToLogExtra("AddAttachments: Stop AddAttachments_Load")
    End Sub

    Private Sub tvFolders_BeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvFolders.BeforeExpand
        ' Only a node whose single child is the nameless placeholder is loaded, so a folder's
        ' subfolders are fetched from the server on its first expansion only.
        DestinationFolder.loadSubfolders(toolkit, e.Node)
    End Sub

    ''' <summary>
    ''' Lists the documents of the chosen folder (outlook_get_folder_documents).
    ''' </summary>
    Private Sub tvFolders_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles tvFolders.AfterSelect
        Log.WriteToLogExtra("AddAttachments: Start tvFolders_AfterSelect")
        ' Both lists are cleared and filled together so that item i of clbDocuments has its id in
        ' documentIds(i), which btnAdd_Click relies on.
        clbDocuments.Items.Clear()
        documentIds.Clear()
        Try
            For Each document As XmlElement In DestinationFolder.postForXml(toolkit, "command=outlook_get_folder_documents&folder=" & e.Node.Name).SelectNodes("document")
                documentIds.Add(document.GetAttribute("id"))
                clbDocuments.Items.Add(document.GetAttribute("name"))
            Next
        Catch ex As System.Exception
            ' A failed post or a reply that is no XML leaves the list empty and shows the message.
            MsgBox(ex.Message)
        End Try
        Log.WriteToLogExtra("AddAttachments: Stop tvFolders_AfterSelect")
    End Sub

    Private Sub btnAdd_Click(sender As System.Object, e As System.EventArgs) Handles btnAdd.Click
        Log.WriteToLogExtra("AddAttachments: Start btnAdd_Click")
        Try
            ' The item open in the active inspector; with no inspector open this fails, the error
            ' is logged and shown, and the dialog stays open.
            Dim mail As Object = toolkit.addin.Application.ActiveInspector.CurrentItem
            For Each i As Integer In clbDocuments.CheckedIndices
                ' Each checked document is fetched and attached in turn, e.g. with items 0 and 2
                ' checked, documentIds(0) and documentIds(2) are fetched. If one fails, those
                ' attached before it stay on the mail and the dialog is not closed.
                Instructions.addDocument(toolkit, mail, documentIds(i), clbDocuments.Items(i))
            Next
            Me.Close()
        Catch ex As System.Exception
            Log.WriteToLog(ex)
            MsgBox(ex.Message)
        End Try
        Log.WriteToLogExtra("AddAttachments: Stop btnAdd_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("AddAttachments: Called btnCancel_Click")
        Me.Close()
    End Sub
End Class
