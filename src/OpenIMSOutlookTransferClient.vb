Imports System.Threading

Public Class OpenIMSOutlookTransferClient
    'This class is en extension of the form class to make a simple userinterface.
    Private Title As String
    Private userThread As Thread
    Private allowClosing As Boolean = True
    Private toolkit As OpenIMSToolkit
    ''' <summary>
    ''' This holds only the lines logged with isError set.
    ''' </summary>
    Public errors As New Collections.ArrayList

    Public Sub New(ByRef tk As OpenIMSToolkit)
        toolkit = tk
        InitializeComponent()
    End Sub

    Public Sub changeStatus(ByVal inpt As String, Optional ByVal isError As Boolean = False)
        'Adds a line to the log and shows it as the tray text. The tray text is shortened to fit.
        ' A job thread has the window's own thread add the line and waits for it: window calls from two threads at once hang.
        If InvokeRequired Then
            Invoke(New Action(Of String, Boolean)(AddressOf changeStatus), inpt, isError)
            Exit Sub
        End If
        If isError Then errors.Add(inpt)
        TextBox1.AppendText("[" & DateTime.Now & "] " & inpt & vbNewLine)
        ' NotifyIcon.Text rejects text longer than 63 characters, so long lines are cut to 60
        ' characters plus "...". A 70-character message becomes 63 characters. The full line still
        ' goes to the log.
        If Len(inpt) >= 64 Then inpt = Mid(inpt, 1, 60) & "..."
        NotifyIcon.Text = inpt
    End Sub

    Public Sub allowClosingForm(Optional ByVal b As Boolean = True, Optional ByVal msg As String = "", Optional ByVal title As String = "OpenIMS Outlook Integration", Optional type As ToolTipIcon = ToolTipIcon.Info)
        'OpenIMS cannot be closed by the usr, while it is working in the background. it will only be allowed to shutdown, if it is really necessary from an application point of view
        ' A job thread hands the call to the window's thread, as the tray icon and the queue count are the window's.
        If InvokeRequired Then
            BeginInvoke(New Action(Of Boolean, String, String, ToolTipIcon)(AddressOf allowClosingForm), b, msg, title, type)
            Exit Sub
        End If
        allowClosing = b
        Dim threads As Integer
        ' A balloon appears only for a non-empty message while the form sits in the tray, because
        ' the icon is visible only then.
        If (msg <> "") And NotifyIcon.Visible Then
            threads = toolkit.getAantalThreads()
            If threads > 0 Then
                Dim jobs As String
                If threads = 1 Then
                    jobs = toolkit.ML("1 opdracht", "1 job")
                Else
                    jobs = toolkit.ML(threads & " opdrachten", threads & " jobs")
                End If
                msg = msg & vbNewLine & toolkit.ML("Nog " & jobs & " in de wachtrij.", jobs & " in the queue.")

            End If
            NotifyIcon.ShowBalloonTip(200, title, msg, type)
        End If
    End Sub

    Public Sub setThread(ByVal t As Thread)
        userThread = t
    End Sub

    Public Sub changeTitleStatus(ByVal inpt As String)
        'Displaying the title status
        Me.Text = Title & " (" & inpt & ")"
    End Sub

    Private Sub OpenIMSOutlookTransferClient_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'This method is triggerd when the user clicks on the close entry of the system menu.
        If allowClosing Or (e.CloseReason <> CloseReason.UserClosing) Then
            NotifyIcon.Visible = False
            Me.Hide()
            ' Only the user's close is turned into hiding; a shutdown or the program's exit closes the form.
            e.Cancel = (e.CloseReason = CloseReason.UserClosing)
        Else
            ' After Yes, the close is still cancelled. The form only hides once all jobs are told
            ' to stop.
            If MsgBox("Weet u zeker dat u wilt stoppen?", MsgBoxStyle.YesNo, "OpenIMS Outlook Transfer Client") = MsgBoxResult.Yes Then
                toolkit.stopAllThreads()
                e.Cancel = True
                Me.Hide()
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub NotifyIcon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon.Click

    End Sub

    Private Sub OpenIMSOutlookTransferClient_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'When the ucer minimize this dialog, it wil be put in the tray.
        If Me.WindowState = FormWindowState.Minimized Then
            ' The icon is shown only while the form is minimized. A left click hides the icon
            ' again.
            NotifyIcon.Visible = True
            If allowClosing = False Then
                NotifyIcon.ShowBalloonTip(200, "OpenIMS Outlook Transfer Client", toolkit.ML("Het proces zal op de achtergrond verder uitgevoerd worden....", "The process will continue in the background..."), ToolTipIcon.Info)
            End If
            Me.Hide()
        End If
    End Sub

    Private Sub NotifyIcon_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon.MouseClick
        'When the user clicks on the tray icon the formulier wil be resorted and displayed.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            NotifyIcon.Visible = False
        End If
    End Sub

    Public Function horzLine() As String
        Return "#############################################"
    End Function

    Private Sub TextBox1_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
