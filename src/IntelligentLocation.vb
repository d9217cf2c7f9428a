Imports System.Xml
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' Offers the places the server proposes for a mail or an attachment (outlook_get_intelligent_locations):
''' DMS documents of the same name, which get it as a new version, and folders. The caller reads
''' retfile or retfolder afterwards; both stay Nothing when the user cancels.
''' </summary>
Public Class IntelligentLocation
    Private toolkit As OpenIMSToolkit
    Public retfile As String
    Public retfolder As String
    ''' <summary>
    ''' The file or folder element of each lstLocations item, in the same order.
    ''' </summary>
    Private locations As New List(Of XmlElement)
    ' Logging
    Private Log As New AddinLog

    ''' <summary>
    ''' item is an Attachment, asked for by its file name and its mail's subject and sender, or a
    ''' MailItem, which is filed as its subject with .msg.
    ''' </summary>
    Public Sub New(ByRef tk As OpenIMSToolkit, ByVal item As Object, ByRef theaddin As ThisAddIn)

        ' This call is required by the designer.
        InitializeComponent()
        Log.WriteToLogExtra("IntelligentLocation: Start new")
        toolkit = tk
        Me.Text = tk.ML("Kies de plaats in het DMS", "Choose the place in the DMS")
        lblDescription.Text = tk.ML("Kies een document voor een nieuwe versie, of een map.", "Choose a document for a new version, or a folder.")
        btnOk.Text = tk.ML("Ok", "Ok")
        btnCancel.Text = tk.ML("Annuleren", "Cancel")
        Dim mail As Object = item
        Dim filename As String
        If TypeOf item Is Outlook.Attachment Then
            mail = item.Parent
            filename = item.FileName
        Else
            filename = item.Subject & ".msg"
        End If
        Dim params As String = "command=outlook_get_intelligent_locations&filename=" & Uri.EscapeDataString(filename) &
            "&subject=" & Uri.EscapeDataString(mail.Subject & "") & "&emailaddress=" & Uri.EscapeDataString(mail.SenderEmailAddress & "")
        For Each location As XmlElement In DestinationFolder.postForXml(tk, params).SelectNodes("*")
            locations.Add(location)
            If location.Name = "file" Then
                lstLocations.Items.Add(tk.ML("Nieuwe versie van ", "New version of ") & location.GetAttribute("name") & " (" & location.GetAttribute("folder") & ")")
            Else
                lstLocations.Items.Add(tk.ML("Map ", "Folder ") & location.GetAttribute("name"))
            End If
        Next
        Log.WriteToLogExtra("IntelligentLocation: Stop new")
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Log.WriteToLogExtra("IntelligentLocation: Start btnOk_Click")
        ' Without a chosen place the dialog stays open.
        If lstLocations.SelectedIndex >= 0 Then
            Dim location As XmlElement = locations(lstLocations.SelectedIndex)
            If location.Name = "file" Then
                retfile = location.GetAttribute("id")
            Else
                retfolder = location.GetAttribute("id")
            End If
            Me.Close()
        End If
        Log.WriteToLogExtra("IntelligentLocation: Stop btnOk_Click")
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Log.WriteToLogExtra("IntelligentLocation: Called btnCancel_Click")
        retfile = Nothing
        retfolder = Nothing
        Me.Close()
    End Sub

    Private Sub lstLocations_DoubleClick(sender As Object, e As System.EventArgs) Handles lstLocations.DoubleClick
        btnOk_Click(sender, e)
    End Sub
End Class
