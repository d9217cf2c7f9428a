''' <summary>
''' Confirms a drop on a task pane folder: the selected mail ("email", with the choice of what to
''' store) or the dropped attachment ("document", dragdropItemName) is filed into saveTo through
''' toDMS.UploadSelectedMailsTo.
''' </summary>
Public Class toDMSForm
    Private toolkit As OpenIMSToolkit
    Private addin As ThisAddIn
    Private item As String
    Public saveTo As String = ""
    ''' <summary>
    ''' Set by the caller after Show, so it is read only when Ok is clicked.
    ''' </summary>
    Public dragdropItemName As String = ""
    ' Logging
    Private Log As New AddinLog

    Public Sub New(ByRef tk As OpenIMSToolkit, ByRef theaddin As ThisAddIn, ByVal item As String, ByVal pos As Point)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("toDMSForm: Start new")
        toolkit = tk
        addin = theaddin
        Me.item = item
        Me.Location = pos
        Me.Text = tk.ML("Plaats in DMS", "Save to DMS")
        Log.WriteToLogExtra("toDMSForm: Stop new")
    End Sub

    Private Sub toDMSForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log.WriteToLogExtra("toDMSForm: Start toDMSForm_Load")
        If item = "document" Then
            lblDescription.Text = toolkit.ML("De bijlage in deze map van het DMS plaatsen?", "Save the attachment in this DMS folder?")
        Else
            lblDescription.Text = toolkit.ML("De geselecteerde e-mail in deze map van het DMS plaatsen?", "Save the selected e-mail in this DMS folder?")
        End If
        lblMode.Text = toolkit.ML("Opslaan", "Store")
        btnOk.Text = toolkit.ML("Ok", "Ok")
        btnCancel.Text = toolkit.ML("Annuleren", "Cancel")
        DestinationFolder.fillModes(toolkit, cboMode)
        lblMode.Visible = item = "email"
        cboMode.Visible = lblMode.Visible
        Log.WriteToLogExtra("toDMSForm: Stop toDMSForm_Load")
    End Sub

    ''' <summary>
    ''' An attachment is filed with mode 2 (attachments only), restricted to dragdropItemName.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Log.WriteToLogExtra("toDMSForm: Start btnOk_Click")
        Dim td As New toDMS
        td.saveTo = saveTo
        td.dragdropItemName = dragdropItemName
        td.indexMode = If(item = "document", 2, cboMode.SelectedIndex)
        toolkit.startThread(td.getThread(addin.Application.ActiveExplorer.Selection, 4, toolkit))
        Me.Close()
        Log.WriteToLogExtra("toDMSForm: Stop btnOk_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("toDMSForm: Called btnCancel_Click")
        Me.Close()
    End Sub
End Class
