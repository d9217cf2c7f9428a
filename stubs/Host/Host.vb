' Stand-in for the mail client (Outlook) and its add-in runtime: the start program. It loads a mailbox folder through
' the host API stand-in (stubs/Office), loads the built add-in by path and hands it to the runtime loader as the real
' host does, and shows a plain main window: folders, the mails of the current folder, the add-in's ribbon buttons,
' command bars, context menu and task panes; opened and new mails get an ItemWindow.
' Run: mono Host.exe <add-in dll> <mailbox folder> [mail to open without a main window (its Subject)]
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core

Module Host
    Friend App As Outlook.Application
    Friend Ribbon As Office.IRibbonExtensibility
    Friend ReadOnly RibbonUI As New Office.RibbonUI
    Friend ReadOnly Session As New ApplicationContext
    Friend ReadOnly Copied As New List(Of Object)
    ReadOnly uiThread As New WindowsFormsSynchronizationContext, uiThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
    ReadOnly ribbonXml As New Dictionary(Of String, XmlDocument)

    Sub Main(args As String())
        Dim harmony As New HarmonyLib.Harmony("Host")
        harmony.Patch(GetType(Process).GetMethod("StartWithShellExecuteEx", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic),
                      New HarmonyLib.HarmonyMethod(GetType(Host).GetMethod("ShellExecute")))
        App = Outlook.Application.Start(Path.GetFullPath(args(1)))
        Dim inbox = App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        Dim explorer As Outlook.Explorer = Nothing, inspector As Outlook.Inspector = Nothing
        If args.Length > 2 Then
            ' Opened on its own (as a mail file is): the client starts with that mail and no main window.
            inspector = App.OpenInspector(inbox.Items.Cast(Of Object).First(Function(m) m.Subject = args(2)))
        Else
            explorer = App.OpenExplorer(inbox)
        End If
        Dim addin = Microsoft.VisualStudio.Tools.Applications.Runtime.AddInRuntime.Load(Reflection.Assembly.LoadFrom(Path.GetFullPath(args(0))), App)
        Ribbon = addin.RuntimeRibbon
        AddHandler App.Inspectors.NewInspector, AddressOf ShowInspector
        If explorer IsNot Nothing Then Session.MainForm = New ExplorerWindow(explorer, addin.RuntimeTaskPanes) Else ShowInspector(inspector)
        If Session.MainForm IsNot Nothing OrElse App.Inspectors.Count > 0 Then Application.Run(Session)
        Try
            App.RaiseQuit()
            Microsoft.VisualStudio.Tools.Applications.Runtime.AddInRuntime.Unload(addin)
        Catch ex As Exception
            Console.Error.WriteLine("Add-in failed on quit: " & ex.ToString())
        End Try
    End Sub

    ' An inspector that is still open once the add-in has seen it (NewInspector) gets its window.
    ' Windows belong to the UI thread; an add-in job may open a mail (Display) from its own thread.
    Sub ShowInspector(inspector As Outlook.Inspector)
        If Threading.Thread.CurrentThread.ManagedThreadId <> uiThreadId Then
            uiThread.Post(Sub() ShowInspector(inspector), Nothing)
        ElseIf IsOpen(inspector) Then
            Dim window As New ItemWindow(inspector)
            If Not window.IsDisposed Then window.Show()
        End If
    End Sub

    Function IsOpen(inspector As Outlook.Inspector) As Boolean
        Return App.Inspectors.Cast(Of Object).Contains(inspector)
    End Function

    ' Stand-in for the desktop shell opening a URL: Mono's Process.Start(url) looks for xdg-open but does not run it.
    Function ShellExecute(startInfo As ProcessStartInfo, ByRef __result As Boolean) As Boolean
        If Not startInfo.FileName Like "*://*" Then Return True
        Process.Start(New ProcessStartInfo("xdg-open", """" & startInfo.FileName & """") With {.UseShellExecute = False})
        __result = True
        Return False
    End Function

    ' The add-in's ribbon XML for one kind of window: asked once (GetCustomUI), then its onLoad gets the RibbonUI.
    Function RibbonXmlFor(ribbonId As String) As XmlDocument
        If Not ribbonXml.ContainsKey(ribbonId) Then
            Dim text = Ribbon.GetCustomUI(ribbonId)
            Dim doc As XmlDocument = Nothing
            If Not String.IsNullOrEmpty(text) Then
                doc = New XmlDocument
                doc.LoadXml(text)
                Dim onLoad = doc.DocumentElement.GetAttribute("onLoad")
                If onLoad <> "" Then CallByName(Ribbon, onLoad, CallType.Method, RibbonUI)
            End If
            ribbonXml(ribbonId) = doc
        End If
        Return ribbonXml(ribbonId)
    End Function

    ' The visible controls of a command bar as menu items; a click runs the control (its Click event).
    Function ControlItems(bar As Office.CommandBar) As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        For Each control As Office.CommandBarControl In bar.Controls
            If control.Visible Then
                Dim c As Object = control
                items.Add(New ToolStripMenuItem(control.Caption, Nothing, Sub() c.Execute()) With {.Enabled = control.Enabled, .ToolTipText = control.TooltipText})
            End If
        Next
        Return items
    End Function
End Module

' The add-in's ribbon buttons of one window: the buttons of its ribbon XML, shown and enabled as their callbacks say,
' called by name on the ribbon object with a RibbonControl whose Context is the window's explorer or inspector. As in
' the mail client, the callbacks are asked when the window's ribbon is made and when the add-in invalidates it.
Class RibbonBar
    Inherits ToolStrip
    ReadOnly context As Object

    Sub New(ribbonId As String, context As Object)
        MyBase.New(New ToolStripItem() {})
        Me.context = context
        Dim doc = RibbonXmlFor(ribbonId)
        Visible = doc IsNot Nothing
        If doc Is Nothing Then Return
        For Each group As XmlElement In doc.GetElementsByTagName("group")
            Items.Add(New ToolStripLabel(group.GetAttribute("label") & ":"))
            For Each button As XmlElement In group.GetElementsByTagName("button")
                Dim b = button
                Items.Add(New ToolStripButton(b.GetAttribute("label"), Nothing, Sub() CallBack(b, "onAction")) With {.Tag = b})
            Next
        Next
        UpdateButtons()
        AddHandler RibbonUI.Invalidated, AddressOf RibbonInvalidated
    End Sub

    Function CallBack(button As XmlElement, name As String) As Object
        Dim control As New Office.RibbonControl(button.GetAttribute("id"), context, button.GetAttribute("tag"))
        Return CallByName(Ribbon, button.GetAttribute(name), CallType.Method, control)
    End Function

    Sub UpdateButtons()
        For Each item As ToolStripItem In Items
            Dim b = TryCast(item.Tag, XmlElement)
            If b IsNot Nothing Then
                item.Available = If(b.HasAttribute("getVisible"), CallBack(b, "getVisible"), b.GetAttribute("visible") <> "false")
                item.Enabled = If(b.HasAttribute("getEnabled"), CallBack(b, "getEnabled"), b.GetAttribute("enabled") <> "false")
            End If
        Next
    End Sub

    Sub RibbonInvalidated(controlID As String)
        If InvokeRequired Then BeginInvoke(New MethodInvoker(AddressOf UpdateButtons)) Else UpdateButtons()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandler RibbonUI.Invalidated, AddressOf RibbonInvalidated
        MyBase.Dispose(disposing)
    End Sub
End Class

' The command bars the add-in adds to a window (all but the "Context Menu"), as one toolbar; rebuilt when they change.
Class CommandBarStrip
    Inherits ToolStrip
    ReadOnly bars As Office.CommandBars
    Dim shown As String

    Sub New(bars As Office.CommandBars)
        MyBase.New(New ToolStripItem() {})
        Me.bars = bars
        UpdateButtons()
    End Sub

    Sub UpdateButtons()
        Dim now As New List(Of ToolStripItem)
        For Each bar As Office.CommandBar In bars
            If bar.Name <> "Context Menu" AndAlso bar.Visible Then now.AddRange(ControlItems(bar))
        Next
        Dim signature = String.Join("|", now.Select(Function(i) i.Text & i.Enabled.ToString()))
        If signature <> shown Then
            shown = signature
            Items.Clear()
            Items.AddRange(now.ToArray())
        End If
        Visible = now.Count > 0
    End Sub
End Class

' The main window (Outlook's explorer).
Class ExplorerWindow
    Inherits Form
    ReadOnly explorer As Outlook.Explorer
    ReadOnly body As New Panel With {.Dock = DockStyle.Fill}
    ReadOnly split As New SplitContainer With {.Dock = DockStyle.Fill}
    ReadOnly folderTree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    ReadOnly mailList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
    ReadOnly ribbonBar As RibbonBar
    ReadOnly bars As CommandBarStrip
    WithEvents timer As New Timer With {.Interval = 1000, .Enabled = True}
    Dim shownItems As String, selecting As Boolean, selectionPending As Boolean

    Sub New(explorer As Outlook.Explorer, panes As Microsoft.Office.Tools.CustomTaskPaneCollection)
        Me.explorer = explorer
        Text = "Mail client (stand-in)"
        Size = New Size(1200, 720)
        For Each column In {"From", "Subject", "Date", "Attachments"}
            mailList.Columns.Add(column, If(column = "Subject", 300, 130))
        Next
        split.Panel1.Controls.Add(folderTree)
        split.Panel2.Controls.Add(mailList)
        body.Controls.Add(split)
        For Each pane As Microsoft.Office.Tools.CustomTaskPane In panes
            AddPane(pane)
        Next
        AddHandler panes.PaneAdded, AddressOf AddPane
        Dim hostBar As New ToolStrip
        hostBar.Items.Add("New mail", Nothing, Sub() App.OpenInspector(App.CreateItem(Outlook.OlItemType.olMailItem)))
        hostBar.Items.Add("Copy", Nothing, Sub() CopyMails())
        hostBar.Items.Add("Paste", Nothing, Sub() PasteMails())
        ribbonBar = New RibbonBar("Microsoft.Outlook.Explorer", explorer)
        bars = New CommandBarStrip(explorer.CommandBars)
        Controls.AddRange({body, bars, ribbonBar, hostBar})
        AddFolders(folderTree.Nodes, App.Session.Folders)
        folderTree.ExpandAll()
        AddHandler folderTree.AfterSelect, Sub(s, e) SwitchFolder(e.Node.Tag)
        AddHandler mailList.SelectedIndexChanged, AddressOf MailList_SelectedIndexChanged
        AddHandler mailList.DoubleClick, Sub() If mailList.SelectedItems.Count > 0 AndAlso TypeOf mailList.SelectedItems(0).Tag Is Outlook.MailItem Then App.OpenInspector(mailList.SelectedItems(0).Tag)
        AddHandler mailList.MouseUp, AddressOf MailList_MouseUp
        AddHandler mailList.ItemDrag, AddressOf MailList_ItemDrag
        AddHandler mailList.KeyDown, AddressOf MailList_KeyDown
        folderTree.SelectedNode = FindNode(folderTree.Nodes, explorer.CurrentFolder)
    End Sub

    Sub AddFolders(nodes As TreeNodeCollection, folders As Outlook.Folders)
        For Each folder As Outlook.MAPIFolder In folders
            Dim node = nodes.Add(folder.Name)
            node.Tag = folder
            AddFolders(node.Nodes, folder.Folders)
        Next
    End Sub

    Function FindNode(nodes As TreeNodeCollection, folder As Outlook.MAPIFolder) As TreeNode
        For Each node As TreeNode In nodes
            If node.Tag.EntryID = folder.EntryID Then Return node
            Dim found = FindNode(node.Nodes, folder)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ' A custom task pane docked at the right; its width follows the splitter, its visibility the pane's Visible.
    ' Its control sits at (0,0) of a panel of its own, as in the mail client; the title is outside that panel.
    Sub AddPane(pane As Microsoft.Office.Tools.CustomTaskPane)
        Dim box As New Panel With {.Dock = DockStyle.Right, .Width = If(pane.Width > 0, pane.Width, pane.Control.Width)}
        Dim holder As New Panel With {.Dock = DockStyle.Fill}
        Dim splitter As New Splitter With {.Dock = DockStyle.Right}
        pane.Control.Dock = DockStyle.Fill
        holder.Controls.Add(pane.Control)
        box.Controls.Add(holder)
        box.Controls.Add(New Label With {.Text = pane.Title, .Dock = DockStyle.Top, .Height = 18})
        body.Controls.Add(splitter)
        body.Controls.Add(box)
        split.BringToFront()
        AddHandler splitter.SplitterMoved, Sub() pane.Width = box.Width
        Dim show = Sub()
                       If pane.Width > 0 Then box.Width = pane.Width
                       box.Visible = pane.Visible
                       splitter.Visible = pane.Visible
                   End Sub
        show()
        AddHandler pane.VisibleChanged, Sub() If InvokeRequired Then BeginInvoke(show) Else show()
    End Sub

    Sub SwitchFolder(folder As Outlook.MAPIFolder)
        explorer.SwitchFolder(folder)
        ShowFolder()
    End Sub

    ' The mails of the current folder, rebuilt when they change; the rows of the explorer's Selection are selected.
    Sub ShowFolder()
        Dim items = explorer.CurrentFolder.Items.Cast(Of Object).ToList()
        Dim signature = String.Join("|", items.Select(Function(i) i.EntryID & i.Subject))
        If signature = shownItems Then Return
        shownItems = signature
        Dim selected = explorer.Selection.Cast(Of Object).Select(Function(i) i.EntryID).ToList()
        selecting = True
        mailList.BeginUpdate()
        mailList.Items.Clear()
        For Each item In items
            Dim row As ListViewItem
            If TypeOf item Is Outlook.MailItem Then
                row = New ListViewItem({item.SenderName, item.Subject, If(item.Sent, CDate(item.SentOn).ToString("g"), ""), item.Attachments.Count.ToString()})
            Else
                row = New ListViewItem({item.Subject, If(TypeOf item Is Outlook.ContactItem, item.Email1Address, ""), "", ""})
            End If
            row.Tag = item
            row.Selected = selected.Contains(item.EntryID)
            mailList.Items.Add(row)
        Next
        mailList.EndUpdate()
        selecting = False
    End Sub

    Function SelectedMails() As List(Of Object)
        Return mailList.SelectedItems.Cast(Of ListViewItem).Select(Function(r) r.Tag).ToList()
    End Function

    Sub MailList_SelectedIndexChanged(sender As Object, e As EventArgs)
        If selecting OrElse selectionPending Then Return
        selectionPending = True
        BeginInvoke(New MethodInvoker(Sub()
                                          selectionPending = False
                                          explorer.SelectItems(SelectedMails())
                                      End Sub))
    End Sub

    ' Right-click: OnUpdate is raised on the explorer's command bars, then their "Context Menu" is shown.
    Sub MailList_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        explorer.SelectItems(SelectedMails())
        explorer.CommandBars.RaiseUpdate()
        Dim menu As New ContextMenuStrip
        menu.Items.AddRange(ControlItems(explorer.CommandBars("Context Menu")).ToArray())
        If menu.Items.Count > 0 Then menu.Show(mailList, e.Location)
    End Sub

    ' Dragging mails gives the drop their summary as "Text", as the client does.
    Sub MailList_ItemDrag(sender As Object, e As ItemDragEventArgs)
        explorer.SelectItems(SelectedMails())
        Dim text = String.Join(vbCrLf, mailList.SelectedItems.Cast(Of ListViewItem).Select(Function(r) String.Join(vbTab, r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))))
        mailList.DoDragDrop(New DataObject("Text", "From" & vbTab & "Subject" & vbTab & "Date" & vbTab & "Attachments" & vbCrLf & text), DragDropEffects.Copy)
    End Sub

    Sub MailList_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.C Then CopyMails()
        If e.Control AndAlso e.KeyCode = Keys.V Then PasteMails()
    End Sub

    Sub CopyMails()
        Copied.Clear()
        Copied.AddRange(SelectedMails())
    End Sub

    ' Paste into the current folder (BeforeItemPaste, then the folders' FolderChange).
    Sub PasteMails()
        If Copied.Count = 0 Then Return
        explorer.PasteItems(Copied.ToList(), explorer.CurrentFolder)
        ShowFolder()
    End Sub

    Sub Timer_Tick() Handles timer.Tick
        bars.UpdateButtons()
        ShowFolder()
    End Sub
End Class
