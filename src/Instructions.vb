Imports System.IO
Imports System.Threading
''' <summary>
''' Carries out an instruction mail (To "OpenIMSInstructionFile"). Its body holds a line
''' document=&lt;DMS document id&gt;,&lt;file name&gt; per document to attach and may hold
''' subject=&lt;text&gt; and to=&lt;address&gt;. The documents are fetched from the DMS and attached
''' to a new mail with that subject and recipient, which is displayed; the instruction mail, kept
''' open while this runs, is then closed without saving.
''' </summary>
Public Class Instructions
    Private body As String
    Private toolkit As OpenIMSToolkit
    Private mail As Object
    Private form As OpenIMSOutlookTransferClient
    ' Logging
    Private Log As New AddinLog

    ''' <summary>
    ''' Returns the job thread, not started, that carries out the instruction body on item. The
    ''' status window is fetched here, on the calling thread.
    ''' </summary>
    Public Function init(ByVal body As String, ByRef tk As OpenIMSToolkit, ByVal item As Object) As Thread
        Log.WriteToLogExtra("Instructions: Start init")
        Me.body = body
        toolkit = tk
        mail = item
        form = toolkit.getForm()
        Log.WriteToLogExtra("Instructions: Stop init")
        Return New Thread(New ThreadStart(AddressOf carryOut))
    End Function

    Private Sub carryOut()
        Log.WriteToLogExtra("Instructions: Start carryOut")
        Try
            Dim newMail As Object = toolkit.addin.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            Dim subject As String = ""
            Dim recipient As String = ""
            For Each line As String In body.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                line = line.Trim
                Dim value As String = Mid(line, InStr(line, "=") + 1)
                If line.StartsWith("document=") Then
                    Dim document() As String = value.Split(","c)
                    form.changeStatus(toolkit.ML("Document " & value & " wordt toegevoegd", "Adding document " & value), False)
                    addDocument(toolkit, newMail, document(0), document(document.Length - 1))
                ElseIf line.StartsWith("subject=") Then
                    subject = value
                ElseIf line.StartsWith("to=") Then
                    recipient = value
                End If
            Next
            newMail.Subject = subject
            newMail.To = recipient
            newMail.Display()
            mail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            form.changeStatus(toolkit.ML("De documenten zijn toegevoegd", "The documents have been added"), False)
        Catch ex As Exception
            Log.WriteToLog(ex)
            form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & ex.Message, True)
        End Try
        toolkit.runNextThread()
        Log.WriteToLogExtra("Instructions: Stop carryOut")
    End Sub

    ''' <summary>
    ''' Fetches the newest version of DMS document id (outlook_get_document, base64) into a new temp
    ''' folder as file name, and attaches it to mail. An empty reply means the DMS has no such document.
    ''' </summary>
    Friend Shared Sub addDocument(ByVal tk As OpenIMSToolkit, ByVal mail As Object, ByVal id As String, ByVal name As String)
        Dim reply As String = tk.postData("command=outlook_get_document&document=" & id, "")
        If reply = "" Then Throw New Exception(tk.ML("Document niet gevonden: ", "Document not found: ") & id)
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllBytes(file, Convert.FromBase64String(reply))
        mail.Attachments.Add(file)
    End Sub
End Class
