Imports System.Net
Imports System.Threading
Imports Microsoft.Office.Interop

''' <summary>
''' Shared services of the add-in: the settings under HKCU\Software\OpenIMS\Settings, the form posts
''' to the DMS server, the job queue (one job thread runs at a time; each job ends by calling
''' runNextThread), the status window, the dialogs and the user's language.
''' </summary>
Public Class OpenIMSToolkit
    Public addin As ThisAddIn
    Public strKey As String = ""
    Public strUserName As String = ""
    Public strSuperGroup As String = ""
    Public strServer As String = ""
    Public strOpenIMSExec As String = ""
    Public strUsessl As String = ""
    Public strDisableNewInspector As String = ""
    Public strLastMinuteItemCheck As String = ""
    Private Log As New AddinLog
    Private form As OpenIMSOutlookTransferClient
    Private queue As New Collections.Generic.List(Of Thread)
    Private running As Thread

    Public Sub New(ByVal addin As ThisAddIn)
        Me.addin = addin
        GetSettings()
    End Sub

    Public Function ML(ByVal dutch As String, ByVal english As String) As String
        If Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "nl" Then Return dutch
        Return english
    End Function

#Region "Settings"
    Private Function ReadSetting(ByVal name As String) As String
        Return CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", name, ""))
    End Function

    ''' <summary>
    ''' Reads every value; True when the server and the session key, which every server call needs,
    ''' are there.
    ''' </summary>
    Public Function GetSettings() As Boolean
        Log.WriteToLogExtra("OpenIMSToolkit: Start GetSettings")
        strServer = ReadSetting("Server")
        strKey = ReadSetting("Key")
        strUserName = ReadSetting("UserName")
        strSuperGroup = ReadSetting("SuperGroup")
        strOpenIMSExec = ReadSetting("OpenIMSExec")
        strUsessl = ReadSetting("Usessl")
        strDisableNewInspector = ReadSetting("DisableNewInspector")
        strLastMinuteItemCheck = ReadSetting("LastMinuteItemCheck")
        Log.WriteToLogExtra("OpenIMSToolkit: Stop GetSettings")
        Return strServer <> "" And strKey <> ""
    End Function

    ''' <summary>
    ''' True when also the user, the super group and the transfer agent, which the uploads need, are
    ''' set.
    ''' </summary>
    Public Function CheckSettings() As Boolean
        Dim ok As Boolean = GetSettings() And strUserName <> "" And strSuperGroup <> "" And strOpenIMSExec <> ""
        If Not ok Then Log.WriteToLog("OpenIMSToolkit.CheckSettings: settings incomplete (Server, Key, UserName, SuperGroup, OpenIMSExec)")
        Return ok
    End Function
#End Region

#Region "Server"
    Private Function DoPost(ByVal params As String, ByVal extraParams As String) As String
        Dim client As New WebClient
        client.Headers.Add("content-type", "application/x-www-form-urlencoded")
        Return client.UploadString(addin.protocoltouse & strServer & "/nkit/gate.php", "client=OpenIMSOutlookTransferClient&" & params & "&sessionkey=" & strKey & extraParams)
    End Function

    ''' <summary>
    ''' One post; a failed request gives "".
    ''' </summary>
    Public Function postDataSingleTry(ByVal params As String, ByVal extraParams As String) As String
        Try
            Return DoPost(params, extraParams)
        Catch ex As WebException
            Log.WriteToLog("OpenIMSToolkit.postDataSingleTry failed: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Like toDMS.processServerSide: a WebException is retried after 1, 10, 20 and 30 seconds; when
    ''' the last try fails too, an exception with a localized message is thrown.
    ''' </summary>
    Public Function postData(ByVal params As String, ByVal extraParams As String) As String
        For Each pause As Integer In New Integer() {1000, 10000, 20000, 30000}
            Try
                Return DoPost(params, extraParams)
            Catch ex As WebException
                Log.WriteToLog("OpenIMSToolkit.postData failed, retry after " & pause / 1000 & " seconds: " & ex.Message)
                Thread.Sleep(pause)
            End Try
        Next
        Try
            Return DoPost(params, extraParams)
        Catch ex As WebException
            Throw New Exception(ML("Fout tijdens het versturen van de data", "Error while sending data"))
        End Try
    End Function
#End Region

#Region "Job queue"
    Public Sub startThread(ByVal t As Thread)
        If t Is Nothing Then Exit Sub
        SyncLock queue
            queue.Add(t)
            If running Is Nothing OrElse Not running.IsAlive Then startNext()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called by a job as it ends: the next queued job starts. When none is left the status window
    ''' may be closed again.
    ''' </summary>
    Public Sub runNextThread()
        SyncLock queue
            running = Nothing
            startNext()
        End SyncLock
    End Sub

    Private Sub startNext()
        If queue.Count = 0 Then
            If form IsNot Nothing Then form.allowClosingForm(True)
            Exit Sub
        End If
        running = queue(0)
        queue.RemoveAt(0)
        getForm()
        If form.InvokeRequired Then form.BeginInvoke(New MethodInvoker(AddressOf form.Show)) Else form.Show()
        form.setThread(running)
        running.Start()
    End Sub

    Public Function getAantalThreads() As Integer
        SyncLock queue
            If running IsNot Nothing AndAlso running.IsAlive Then Return queue.Count + 1
            Return queue.Count
        End SyncLock
    End Function

    Public Sub stopAllThreads()
        SyncLock queue
            queue.Clear()
            If running IsNot Nothing AndAlso running.IsAlive Then running.Abort()
        End SyncLock
    End Sub
#End Region

#Region "Windows"
    ''' <summary>
    ''' The one status window; made on the first call, which comes from the thread that owns the
    ''' windows (the jobs get it in toDMS.getThread).
    ''' </summary>
    Public Function getForm() As OpenIMSOutlookTransferClient
        If form Is Nothing Then form = New OpenIMSOutlookTransferClient(Me)
        Return form
    End Function

    Public Function getDestFolder() As DestinationFolder
        Return New DestinationFolder(Me)
    End Function

    Public Function getDestOnMeta() As DestinationOnMetadata
        Return New DestinationOnMetadata(Me)
    End Function

    Public Function getAddAttach() As AddAttachments
        Return New AddAttachments(Me)
    End Function

    Public Function OpenBrowser(ByVal url As String) As Boolean
        Try
            System.Diagnostics.Process.Start(url)
            Return True
        Catch ex As Exception
            Log.WriteToLog("OpenIMSToolkit.OpenBrowser failed: " & ex.Message)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The number of mails (IPM.Note) in the selection or, with attachments, of their attachments.
    ''' </summary>
    Public Function aantalItems(ByVal selection As Outlook.Selection, ByVal attachments As Boolean) As Integer
        Dim aantal As Integer = 0
        Try
            For Each item As Object In selection
                If item.MessageClass = "IPM.Note" Then
                    If attachments Then aantal += item.Attachments.Count Else aantal += 1
                End If
            Next
        Catch ex As Exception
        End Try
        Return aantal
    End Function
End Class
