' What the tests share: the DMS server stand-in on a free port with a fresh data folder, the settings the add-in
' reads, a mailbox (the sample one plus a mail with an attachment named like a DMS document) and the mail client
' session with the add-in loaded as the host program loads it. One UI thread serves every session of the run (Ui
' runs a test there); a timer on it answers the windows that would wait for a person: message boxes with Yes/OK,
' other forms with the answer a test gave for their type. URLs the add-in opens are recorded instead of opened.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Outlook_Integration2010

Public Class Session
    Implements IDisposable
    Public Shared ReadOnly Out As String = Path.GetDirectoryName(GetType(Session).Assembly.Location)
    Public Shared ReadOnly Opened As New List(Of String)
    Public DataDir, Mailbox As String
    Public Port As Integer
    Public App As Outlook.Application
    Public Explorer As Outlook.Explorer
    Public Addin As ThisAddIn
    Public Pane As Microsoft.Office.Tools.CustomTaskPane
    Public RibbonXml As String
    Private ReadOnly servers As New List(Of Process)
    Private Shared window As Form
    Private Shared blocked As Boolean
    Private Shared ReadOnly shown As New List(Of String)
    Private Shared ReadOnly answers As New Dictionary(Of String, Action(Of Form))
    Private Shared ReadOnly answered As New List(Of Form)

    Public Sub New()
        Try
            If window Is Nothing Then StartUi()
            Mailbox = NewDir()
            Dim sample = Path.GetFullPath(Path.Combine(Out, "..", "stubs", "mailbox"))
            For Each f In Directory.GetFiles(sample, "*", SearchOption.AllDirectories)
                Dim copy = Mailbox & f.Substring(sample.Length)
                Directory.CreateDirectory(Path.GetDirectoryName(copy))
                File.Copy(f, copy)
            Next
            Dim mail = Directory.CreateDirectory(Path.Combine(Mailbox, "Inbox", "05 Offerte")).FullName
            File.WriteAllText(Path.Combine(mail, "item.txt"), "SenderName: Klant BV" & vbLf & "SenderEmailAddress: klant@example.com" & vbLf &
                              "SentOn: 2024-05-17 09:00:00" & vbLf & "Subject: Offerte herzien" & vbLf & vbLf & "De herziene offerte.")
            File.WriteAllText(Path.Combine(mail, "Offerte.txt"), "Offerte voor Klant BV, herzien: 38 uur.")
            File.WriteAllText(Path.Combine(mail, "Voorwaarden.txt"), "Algemene voorwaarden.")
            DataDir = NewDir()
            Port = StartServer(File.ReadAllText(Path.Combine(Out, "seed.txt")), DataDir)
            For Each value In {"Server=127.0.0.1:" & Port, "Key=demo-key-123", "UserName=jan", "SuperGroup=openims",
                               "OpenIMSExec=mono " & Path.Combine(Out, "TransferAgent.exe") & " %1", "TempDir=" & NewDir()}
                SetSetting(Split(value, "=", 2)(0), Split(value, "=", 2)(1))
            Next
            Ui(AddressOf Launch)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The UI thread (its window is where Ui sends the tests), the answering timer and the URL recorder.</summary>
    Private Shared Sub StartUi()
        Dim harmony As New HarmonyLib.Harmony("Tests")
        harmony.Patch(GetType(Process).GetMethod("StartWithShellExecuteEx", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic),
                      New HarmonyLib.HarmonyMethod(GetType(Session).GetMethod(NameOf(OpenUrl))))
        Dim ready As New ManualResetEvent(False)
        Dim thread As New Thread(Sub()
                                     window = New Form
                                     Dim handle = window.Handle
                                     Dim watcher As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                     AddHandler watcher.Tick, AddressOf Watch
                                     ready.Set()
                                     Application.Run()
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>Starts the mail client on the mailbox with the main window on the Inbox, then loads the add-in, asks
    ''' its ribbon for the main window's XML and shows its task pane, as the host program does.</summary>
    Public Sub Launch()
        Dim fresh As New AddinLog With {.doLog = True} ' the mail client starts as a new process, where the add-in logs
        App = Outlook.Application.Start(Mailbox)
        Explorer = App.OpenExplorer(Inbox)
        Addin = CType(AddInRuntime.Load(GetType(ThisAddIn).Assembly, App), ThisAddIn)
        RibbonXml = Ribbon.GetCustomUI("Microsoft.Outlook.Explorer")
        If RibbonXml IsNot Nothing Then Ribbon.Ribbon_Load(New RibbonUI())
        For Each p As Microsoft.Office.Tools.CustomTaskPane In Addin.RuntimeTaskPanes
            Pane = p
            Dim box As New Form With {.Text = p.Title, .Visible = p.Visible}
            p.Control.Dock = DockStyle.Fill
            box.Controls.Add(p.Control)
            AddHandler p.VisibleChanged, Sub() box.Visible = p.Visible
        Next
    End Sub

    Public ReadOnly Property Ribbon As RibbonOpenIMS
        Get
            Return CType(Addin.RuntimeRibbon, RibbonOpenIMS)
        End Get
    End Property

    Public ReadOnly Property Inbox As Outlook.MAPIFolder
        Get
            Return App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        End Get
    End Property

    ''' <summary>The captions of the message boxes answered so far.</summary>
    Public ReadOnly Property Messages As List(Of String)
        Get
            Return shown
        End Get
    End Property

    Public Function Mail(subject As String) As Outlook.MailItem
        Return Inbox.Items.Cast(Of Object)().First(Function(i) i.Subject = subject)
    End Function

    ''' <summary>A ribbon control of the given window, as the host hands it to a callback.</summary>
    Public Function Control(id As String, Optional window As Object = Nothing) As RibbonControl
        Return New RibbonControl(id, If(window, Explorer), "")
    End Function

    ''' <summary>Runs a test on the UI thread; what it throws is thrown here. A UI thread that does not come back
    ''' within three minutes is blocked: this test and every later one fail.</summary>
    Public Sub Ui(test As Action)
        Dim failure As Exception = Nothing
        If blocked Then Throw New TimeoutException("The UI thread is blocked (see the test that timed out first)")
        Dim result = window.BeginInvoke(New MethodInvoker(Sub()
                                                              Try
                                                                  test()
                                                              Catch ex As Exception
                                                                  failure = ex
                                                              End Try
                                                          End Sub))
        blocked = Not result.AsyncWaitHandle.WaitOne(TimeSpan.FromMinutes(3))
        If blocked Then Throw New TimeoutException("The test did not end within three minutes: the UI thread is blocked")
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Lets the windows and the jobs run until the condition holds (and, when idle, no job is left).</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30, Optional idle As Boolean = True)
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If (Not idle OrElse Addin.toolkit.getAantalThreads() = 0 AndAlso Ribbon.toolkit.getAantalThreads() = 0) AndAlso condition() Then Return
            Thread.Sleep(50)
        Loop While Date.Now < deadline
        Assert.Fail("The job did not give its result within " & seconds & " s")
    End Sub

    ''' <summary>The next form of this type that shows is answered by the given action.</summary>
    Public Shared Sub Answer(Of T As Form)(action As Action(Of T))
        answers(GetType(T).Name) = Sub(f) action(CType(f, T))
    End Sub

    Private Shared Sub Watch(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            Dim act As Action(Of Form) = Nothing
            If Not f.Visible OrElse answered.Contains(f) Then Continue For
            If f.GetType().Name.Contains("MessageBox") Then
                act = AddressOf Confirm
            ElseIf answers.TryGetValue(f.GetType().Name, act) Then
                answers.Remove(f.GetType().Name)
            Else
                Continue For
            End If
            answered.Add(f)
            f.BeginInvoke(New MethodInvoker(Sub() act(f)))
        Next
    End Sub

    Private Shared Sub Confirm(box As Form)
        SyncLock shown
            shown.Add(box.Text)
        End SyncLock
        Dim button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) {"Yes", "&Yes", "OK", "&OK"}.Contains(b.Text))
        If button IsNot Nothing Then button.PerformClick() Else box.DialogResult = DialogResult.Yes
    End Sub

    ''' <summary>Stands in for the desktop opening a URL (Process.Start with a URL): it is recorded.</summary>
    Public Shared Function OpenUrl(startInfo As ProcessStartInfo, ByRef __result As Boolean) As Boolean
        If Not startInfo.FileName Like "*://*" Then Return True
        Opened.Add(startInfo.FileName)
        __result = True
        Return False
    End Function

    ''' <summary>Starts a DMS server stand-in on a free port over a new data folder seeded with the given text.</summary>
    Public Function StartServer(seed As String, dataDir As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim free = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim seedFile = Path.Combine(NewDir(), "seed.txt")
        File.WriteAllText(seedFile, seed)
        Dim server = Process.Start(New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(Out, "DmsServer.exe"), free, dataDir, seedFile}.Select(Function(a) """" & a & """"))) With
                                   {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        servers.Add(server)
        For i = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", free)
                    Return free
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("The DMS server stand-in did not start")
    End Function

    ''' <summary>Raises a control's event as the user's mouse would (its protected On... method).</summary>
    Public Shared Sub Raise(control As Control, method As String, args As EventArgs)
        control.GetType().GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(control, {args})
    End Sub

    Public Shared Function Content(attachment As Outlook.Attachment) As String
        Dim copy = Path.Combine(NewDir(), attachment.FileName)
        attachment.SaveAsFile(copy)
        Return File.ReadAllText(copy)
    End Function

    Public Shared Function Setting(name As String) As String
        Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", name, Nothing))
    End Function

    Public Shared Sub SetSetting(name As String, value As String)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\OpenIMS\Settings")
            key.SetValue(name, value)
            key.Flush() ' Mono writes the registry file some seconds later; the transfer agent, another process, reads it now
        End Using
    End Sub

    Public Shared Function NewDir() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "oit-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>The files now in the DMS server's data folder.</summary>
    Public Function Files() As List(Of String)
        Return Directory.GetFiles(DataDir, "*", SearchOption.AllDirectories).ToList()
    End Function

    ''' <summary>A DMS folder's directory (folder names from the top), or the user's clipboard for none.</summary>
    Public Function Dms(ParamArray names As String()) As String
        If names.Length = 0 Then Return Path.Combine(DataDir, "clip", "openims", "jan")
        Return Path.Combine({DataDir, "dms"}.Concat(names).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server In servers
            If Not server.HasExited Then server.Kill()
        Next
        For Each folder In {DataDir, Mailbox}
            If folder IsNot Nothing Then Directory.Delete(folder, True)
        Next
    End Sub
End Class

''' <summary>Runs the tests of a class in the order of their names.</summary>
Public Class ByName
    Implements Xunit.Sdk.ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class
