Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Asks the metadata fields for a sent mail (the server's sent item fields and place-by-metadata
''' fields, comma-separated names) and files the mail with them through toDMS.UploadEmail; the
''' server places it by those fields.
''' </summary>
Public Class DestinationOnMetadata
    Private toolkit As OpenIMSToolkit
    Public addin As ThisAddIn
    Private email As Outlook.MailItem
    ' Logging
    Private Log As New AddinLog

    Public Sub New(ByRef tk As OpenIMSToolkit)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("DestinationOnMetadata: Start new")
        toolkit = tk
        Me.Text = tk.ML("E-mail in het DMS plaatsen", "Save e-mail to the DMS")
        Log.WriteToLogExtra("DestinationOnMetadata: Stop new")
    End Sub

    Private Sub DestinationOnMetadata_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Log.WriteToLogExtra("DestinationOnMetadata: Start DestinationOnMetadata_Load")
        lblDescription.Text = toolkit.ML("Vul de gegevens in waarmee de verzonden e-mail in het DMS wordt geplaatst.", "Fill in the data used to save the sent e-mail in the DMS.")
        btnOk.Text = toolkit.ML("Ok", "Ok")
        btnCancel.Text = toolkit.ML("Annuleren", "Cancel")
        addFields(pnlFields, addin.getSentItemMetadataFields() & "," & addin.getPlaceUsingMetadataFields())
        Log.WriteToLogExtra("DestinationOnMetadata: Stop DestinationOnMetadata_Load")
    End Sub

    Public Sub setEmail(ByVal item As Outlook.MailItem)
        Log.WriteToLogExtra("DestinationOnMetadata: Called setEmail")
        email = item
    End Sub

    ''' <summary>
    ''' Adds a label and a text box named after the field for each name in the comma-separated list
    ''' fields, one row each.
    ''' </summary>
    Friend Shared Sub addFields(ByVal panel As Panel, ByVal fields As String)
        For Each name As String In Split(fields & "", ",")
            name = name.Trim
            If name <> "" And panel.Controls(name) Is Nothing Then
                Dim y As Integer = (panel.Controls.Count \ 2) * 26
                Dim caption As New Label
                caption.Text = name
                caption.Location = New Point(0, y + 3)
                caption.Size = New Size(110, 20)
                panel.Controls.Add(caption)
                Dim value As New TextBox
                value.Name = name
                value.Location = New Point(115, y)
                value.Width = panel.Width - 135
                panel.Controls.Add(value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The fields of addFields: field name to value.
    ''' </summary>
    Friend Shared Function readFields(ByVal panel As Panel) As Hashtable
        Dim fields As New Hashtable
        For Each box As Control In panel.Controls
            If TypeOf box Is TextBox Then fields(box.Name) = box.Text
        Next
        Return fields
    End Function

    ''' <summary>
    ''' The required fields (comma-separated names in the server settings) that are asked must be
    ''' filled in; until then the dialog stays open.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Log.WriteToLogExtra("DestinationOnMetadata: Start btnOk_Click")
        Dim fields As Hashtable = readFields(pnlFields)
        For Each name As String In Split(addin.ProcessSentItemsRequiredFields & "," & addin.ProcessPlaceByMetadataRequiredFields, ",")
            If fields.ContainsKey(name.Trim) AndAlso fields(name.Trim).Trim = "" Then
                MsgBox(toolkit.ML("Vul het verplichte veld in: ", "Fill in the required field: ") & name.Trim)
                Log.WriteToLogExtra("DestinationOnMetadata: Stop btnOk_Click, required field empty")
                Exit Sub
            End If
        Next
        Dim td As New toDMS
        td.metadatafields = fields
        td.indexMode = 0
        toolkit.startThread(td.getThread1email2(email.Subject, email, 4, toolkit))
        Me.Close()
        Log.WriteToLogExtra("DestinationOnMetadata: Stop btnOk_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("DestinationOnMetadata: Called btnCancel_Click")
        Me.Close()
    End Sub
End Class
