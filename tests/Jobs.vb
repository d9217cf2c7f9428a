' One test per job of the add-in (shared/DESIGN.md), in the job's order: each drives the job as the host program
' drives it (ribbon callbacks, command bar buttons, mail client events, the pane's controls, the dialogs' controls)
' and checks its result (what reached the DMS server's data folder, the mailbox, the pane, the settings, the log).
' Jobs 18 and 19 start the add-in anew and come last.
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Outlook_Integration2010

''' <summary>
''' The two-digit job numbers keep the test names in job order, and the jobs lean on one another:
''' later ones read files that earlier ones wrote (Projects\Offerte.txt after Job04), expect the
''' pane state an earlier job left, and Job19 unloads the add-in, so nothing can run after it.
''' </summary>
<TestCaseOrderer("Tests.ByName", "Tests")>
Public Class Jobs
    Implements IClassFixture(Of Session)
    Private ReadOnly s As Session

    ''' <summary>
    ''' xUnit builds a new Jobs object for each test, but the session passed in is always the same
    ''' fixture instance.
    ''' </summary>
    Public Sub New(session As Session)
        s = session
    End Sub

    ''' <summary>
    ''' Files that are present now but absent from the snapshot, kept only if their name ends with
    ''' the extension; for example, before = {a.msg} and now = {a.msg, b.msg, b.manifest} gives
    ''' {b.msg} for ".msg". Files that were changed but not added never show up here.
    ''' </summary>
    Private Function Added(before As List(Of String), extension As String) As List(Of String)
        Return s.Files().Except(before).Where(Function(f) f.EndsWith(extension)).ToList()
    End Function

    ''' <summary>
    ''' Finds a command bar control by its tag; CType throws if the control found is not a
    ''' CommandBarButton.
    ''' </summary>
    Private Function Button(bar As CommandBar, tag As String) As CommandBarButton
        Return CType(bar.FindControl(Tag:=tag), CommandBarButton)
    End Function

    ''' <summary>
    ''' Checks the state the add-in reaches on loading: the server settings reply, the visible
    ''' buttons of the OpenIMS bar in their exact order, the shown pane with its two top folders,
    ''' and ribbon XML that puts the button on the add-ins tab and names btnMailToDMSClick, the
    ''' callback that Job02 calls directly.
    ''' </summary>
    <Fact>
    Public Sub Job01_StartUp()
        s.Ui(Sub()
                 Assert.StartsWith("ok;", s.Addin.ServerSettings)
                 ' Only visible controls are compared, and Assert.Equal compares sequences element
                 ' by element, so a hidden control may sit on the bar, but a reordered one fails.
                 Assert.Equal({"MailToDMS", "MailToDMSIn", "AttachmentToDMS", "OverwriteExistingDocument"},
                              s.Explorer.CommandBars("OpenIMS").Controls.Cast(Of CommandBarControl)().Where(Function(c) c.Visible).Select(Function(c) c.Tag))
                 Assert.True(s.Pane.Visible)
                 Assert.Equal({"Projects", "Algemeen"}, CType(s.Pane.Control, UserControlOpenIMSAdvanced).TreeViewAlg.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                 Assert.Contains("<tab idMso=""TabAddIns"">", s.RibbonXml)
                 Assert.Contains("label=""Copy e-mail to DMS"" onAction=""btnMailToDMSClick""", s.RibbonXml)
             End Sub)
    End Sub

    ''' <summary>
    ''' Saves a selected mail to the DMS root through the ribbon; the work finishes after the click
    ''' returns, so the test polls for the result.
    ''' </summary>
    <Fact>
    Public Sub Job02_MailToDMS()
        s.Ui(Sub()
                 Dim mail = s.Mail("Vergadering volgende week")
                 Dim before = s.Files()
                 s.Explorer.SelectItems({mail})
                 s.Ribbon.btnMailToDMSClick(s.Control("btnMailToDMS"))
                 ' Waits for exactly one new manifest; the .msg beside it is then taken with
                 ' Single, which fails if none or several new .msg files arrived.
                 s.WaitFor(Function() Added(before, ".manifest").Count = 1)
                 Dim msg = Added(before, ".msg").Single()
                 Assert.Equal(s.Dms(), Path.GetDirectoryName(msg))
                 Assert.Contains("Subject: Vergadering volgende week", File.ReadAllText(msg))
                 ' Manifests hold a key line, then a value line; an empty line after TARGETDIR
                 ' matches the .msg landing straight in the DMS root, as checked above.
                 Assert.Contains("TARGETDIR" & vbCrLf & vbCrLf, File.ReadAllText(Path.ChangeExtension(msg, ".manifest")))
                 ' The saved mail is marked with a category, and that mark is checked here.
                 Assert.Equal("Rode categorie", mail.Categories)
             End Sub)
    End Sub

    ''' <summary>
    ''' The chosen mail has two attachments, so two manifests are awaited: one for the text file,
    ''' whose bytes must equal the copy in the mailbox folder on disk, and one for the image.
    ''' </summary>
    <Fact>
    Public Sub Job03_AttachmentToDMS()
        s.Ui(Sub()
                 Dim before = s.Files()
                 s.Explorer.SelectItems({s.Mail("Aanvraag offerte nieuwbouw")})
                 s.Ribbon.btnAttachmentsToDMSClick(s.Control("btnAttachmentsToDMS"))
                 s.WaitFor(Function() Added(before, ".manifest").Count = 2)
                 Dim text = Added(before, ".txt").Single()
                 Assert.Equal(File.ReadAllText(Path.Combine(s.Mailbox, "Inbox", "01 Offerte aanvraag", "Aanvraag.txt")), File.ReadAllText(text))
                 ' TYPE is the extension without its dot and NAME is the file name without its
                 ' extension: Aanvraag.txt gives txt and Aanvraag.
                 Assert.StartsWith("PLUGINTYPE" & vbCrLf & "Outlook" & vbCrLf & "TYPE" & vbCrLf & "txt" & vbCrLf & "NAME" & vbCrLf & "Aanvraag" & vbCrLf, File.ReadAllText(Path.ChangeExtension(text, ".manifest")))
                 Assert.Single(Added(before, ".png"))
             End Sub)
    End Sub

    ''' <summary>
    ''' The dialog answers are queued before the click because the click opens them: first the
    ''' attachment picker, then the location list. The new text must replace the DMS file, and the
    ''' old text must be kept as version 1 under .versions.
    ''' </summary>
    <Fact>
    Public Sub Job04_SaveNewVersion()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.Mail("Offerte herzien")})
                 s.Answer(Of AttachmentSelect)(Sub(f)
                                                   ' The picker's tree has the mail as its single root,
                                                   ' with the attachments as that root's children.
                                                   f.lstEmailAttachments.SelectedNode = f.lstEmailAttachments.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "Offerte.txt")
                                                   f.btnOk.PerformClick()
                                               End Sub)
                 s.Answer(Of IntelligentLocation)(Sub(f)
                                                      f.lstLocations.SelectedIndex = 0 ' the DMS document of the same name comes first
                                                      f.btnOk.PerformClick()
                                                  End Sub)
                 s.Ribbon.btnOverwriteExistingDocumentClick(s.Control("btnOverwriteExistingDocument"))
                 s.WaitFor(Function() File.ReadAllText(s.Dms("Projects", "Offerte.txt")).Contains("herzien"))
                 Assert.StartsWith("Offerte voor Klant BV: 40 uur", File.ReadAllText(s.Dms("Projects", ".versions", "Offerte.txt.v1")))
             End Sub)
    End Sub

    ''' <summary>
    ''' The recent folder Contracten stands for Klanten\Klant BV\Contracten; the mail must arrive
    ''' there, and no inbox item whose subject ends in deleteme may be left behind.
    ''' </summary>
    <Fact>
    Public Sub Job05_MailToDMSFolder()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.Mail("Planning project Dorpsstraat")})
                 s.Answer(Of DestinationFolder)(Sub(f)
                                                    f.lstRecentFolders.SelectedItem = "Contracten"
                                                    f.btnOk.PerformClick()
                                                End Sub)
                 s.Ribbon.btnMailToDMSInClick(s.Control("btnMailToDMSIn"))
                 s.WaitFor(Function() File.Exists(s.Dms("Klanten", "Klant BV", "Contracten", "Planning project Dorpsstraat.msg")))
                 Assert.DoesNotContain(s.Inbox.Items.Cast(Of Object)(), Function(i) i.Subject.EndsWith("deleteme"))
             End Sub)
    End Sub

    <Fact>
    Public Sub Job06_AddAttachments()
        s.Ui(Sub()
                 ' A read window opened first must not hide the compose window's button (the ribbon's view follows the
                 ' mail window the add-in saw open last).
                 Dim read = s.App.OpenInspector(s.Mail("Vergadering volgende week"))
                 ' CreateItem returns Object; assigning it to a MailItem relies on late
                 ' conversion.
                 Dim mail As Outlook.MailItem = s.App.CreateItem(Outlook.OlItemType.olMailItem)
                 Dim window = s.App.OpenInspector(mail)
                 read.Close(Outlook.OlInspectorClose.olDiscard)
                 ' The ribbon is asked about the compose window itself: there it must offer adding
                 ' attachments and must not offer saving the mail.
                 Assert.True(s.Ribbon.btnAddAttachmentsVisible(s.Control("btnAddAttachments", window)))
                 Assert.False(s.Ribbon.btnMailToDMSVisible(s.Control("btnMailToDMS", window)))
                 s.Answer(Of AddAttachments)(Sub(f)
                                                 ' Projects is picked in the folder tree first, so
                                                 ' that the document list holds that folder's files
                                                 ' when Offerte.txt is checked.
                                                 f.tvFolders.SelectedNode = f.tvFolders.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "Projects")
                                                 f.clbDocuments.SetItemChecked(f.clbDocuments.Items.IndexOf("Offerte.txt"), True)
                                                 f.btnAdd.PerformClick()
                                             End Sub)
                 s.Ribbon.btnAddAttachmentsClick(s.Control("btnAddAttachments", window))
                 s.WaitFor(Function() mail.Attachments.Count = 1)
                 ' Outlook collections start at 1, so Attachments(1) is the single attachment; its
                 ' bytes must equal the DMS file as Job04 left it.
                 Assert.Equal(File.ReadAllText(s.Dms("Projects", "Offerte.txt")), Session.Content(mail.Attachments(1)))
                 ' Closing with olDiscard drops the unsent mail, so no draft is left for later
                 ' jobs.
                 window.Close(Outlook.OlInspectorClose.olDiscard)
             End Sub)
    End Sub

    <Fact>
    Public Sub Job07_LinkToDMS()
        s.Ui(Sub()
                 ' Opened is a shared list that outlives each job, so it is cleared first and the
                 ' check sees only the URL from this click.
                 Session.Opened.Clear()
                 s.Ribbon.btnLinkToDMSClick(s.Control("btnLinkToDMS"))
                 Assert.Equal({"http://127.0.0.1:" & s.Port & "/openims/openims.php"}, Session.Opened)
             End Sub)
    End Sub

    ''' <summary>
    ''' The toggle hides the pane and stores no; switching folders must not bring the pane back;
    ''' toggling again shows it and empties the setting. The width is written only when the
    ''' application quits, so 321 is checked after RaiseQuit. The pane is left visible for the pane
    ''' jobs.
    ''' </summary>
    <Fact>
    Public Sub Job08_TogglePanel()
        s.Ui(Sub()
                 s.Ribbon.btnToggleOpenIMSPanelClick(s.Control("btnToggleOpenIMSPanel"))
                 Assert.False(s.Pane.Visible)
                 Assert.Equal("no", Session.Setting("OpenIMSPanelVisible"))
                 s.Explorer.SwitchFolder(s.Inbox)
                 Assert.False(s.Pane.Visible)
                 s.Ribbon.btnToggleOpenIMSPanelClick(s.Control("btnToggleOpenIMSPanel"))
                 Assert.True(s.Pane.Visible)
                 Assert.Equal("", Session.Setting("OpenIMSPanelVisible"))
                 s.Pane.Width = 321
                 s.App.RaiseQuit()
                 Assert.Equal("321", Session.Setting("CustomWidthOpenIMSPanel"))
             End Sub)
    End Sub

    <Fact>
    Public Sub Job09_ContextMenu()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.Mail("Aanvraag offerte nieuwbouw")})
                 ' The context menu's buttons get their visibility from the update event, so it is
                 ' raised after the selection changes.
                 s.Explorer.CommandBars.RaiseUpdate()
                 Dim menu = s.Explorer.CommandBars("Context Menu")
                 Assert.Equal({"contextMailToDMS", "contextMailToDMSIn", "contextAttachmentToDMS"}, menu.Controls.Cast(Of CommandBarControl)().Where(Function(c) c.Visible).Select(Function(c) c.Tag))
                 Dim before = s.Files()
                 Button(menu, "contextMailToDMS").Execute()
                 s.WaitFor(Function() Added(before, ".manifest").Count = 1)
                 Assert.Contains("Subject: Aanvraag offerte nieuwbouw", File.ReadAllText(Added(before, ".msg").Single()))
                 ' Starts at -1 so that the wait below ends only after the dialog handler has run;
                 ' any real count is 0 or more.
                 Dim listed = -1
                 s.Answer(Of DestinationFolder)(Sub(f)
                                                    listed = f.clbAttachments.Items.Count
                                                    f.btnCancel.PerformClick()
                                                End Sub)
                 Button(menu, "contextMailToDMSIn").Execute()
                 s.WaitFor(Function() listed >= 0)
                 ' This mail has two attachments, as Job03's two manifests show, and the folder
                 ' dialog must list both before it is cancelled.
                 Assert.Equal(2, listed)
             End Sub)
    End Sub

    <Fact>
    Public Sub Job10_CommandBars()
        s.Ui(Sub()
                 Dim before = s.Files()
                 s.Explorer.SelectItems({s.Mail("Planning project Dorpsstraat")})
                 ' The command bar button must behave like the ribbon's: one manifest and one
                 ' .csv, the attachment of this mail.
                 Button(s.Explorer.CommandBars("OpenIMS"), "AttachmentToDMS").Execute()
                 s.WaitFor(Function() Added(before, ".manifest").Count = 1)
                 Assert.Single(Added(before, ".csv"))
                 Dim window = s.App.OpenInspector(s.Mail("Vergadering volgende week"))
                 Dim bar = window.CommandBars("OpenIMS")
                 Assert.True(bar.Visible)
                 ' An inspector's OpenIMS bar shows five controls, one more than the explorer bar
                 ' checked in Job01.
                 Assert.Equal(5, bar.Controls.Cast(Of CommandBarControl)().Count(Function(c) c.Visible))
                 before = s.Files()
                 ' The explorer selection is emptied, so the mail that gets saved can only come
                 ' from the open window.
                 s.Explorer.SelectItems(New Object() {})
                 Button(bar, "inspMailToDMS").Execute()
                 s.WaitFor(Function() Added(before, ".manifest").Count = 1)
                 Assert.Contains("Subject: Vergadering volgende week", File.ReadAllText(Added(before, ".msg").Single()))
                 window.Close(Outlook.OlInspectorClose.olDiscard)
             End Sub)
    End Sub

    ''' <summary>
    ''' Sending a mail whose subject holds [DMS] brings up the metadata form, whose Dossier field
    ''' decides the folder (Project Beta under Projects); a plain mail to a known customer brings up
    ''' the folder dialog instead. Each answer is queued just before its send.
    ''' </summary>
    <Fact>
    Public Sub Job11_Send()
        s.Ui(Sub()
                 Dim ruled As Outlook.MailItem = s.App.CreateItem(Outlook.OlItemType.olMailItem)
                 ruled.Subject = "Verslag [DMS]"
                 ruled.To = "Klant BV <klant@example.com>"
                 s.Answer(Of DestinationOnMetadata)(Sub(f)
                                                        f.pnlFields.Controls("Dossier").Text = "Project Beta"
                                                        f.btnOk.PerformClick()
                                                    End Sub)
                 s.App.SendItem(ruled)
                 s.WaitFor(Function() File.Exists(s.Dms("Projects", "Project Beta", "Verslag [DMS].msg")))
                 Dim other As Outlook.MailItem = s.App.CreateItem(Outlook.OlItemType.olMailItem)
                 other.Subject = "Offerte verstuurd"
                 other.To = "Klant BV <klant@example.com>"
                 s.Answer(Of DestinationFolder)(Sub(f)
                                                    f.lstRecentFolders.SelectedItem = "Contracten"
                                                    f.btnOk.PerformClick()
                                                End Sub)
                 s.App.SendItem(other)
                 s.WaitFor(Function() File.Exists(s.Dms("Klanten", "Klant BV", "Contracten", "Offerte verstuurd.msg")))
                 ' Some message shown during these sends must contain this caption or text.
                 Assert.Contains("OpenIMS Outlook registration", s.Messages)
             End Sub)
    End Sub

    <Fact>
    Public Sub Job12_InstructionMail()
        s.Ui(Sub()
                 Dim instruction = s.Inbox.Items.Cast(Of Object)().First(Function(i) i.To = "OpenIMSInstructionFile")
                 ' A copy is taken before opening, so a second, identical instruction can be
                 ' opened afterwards.
                 Dim again = instruction.Copy()
                 ' Nothing while no inspector is open, thanks to the ?. operator; otherwise the
                 ' item the active window shows.
                 Dim shown = Function() s.App.ActiveInspector()?.CurrentItem
                 s.App.OpenInspector(instruction)
                 ' Opening the instruction must replace the shown item with a newly made mail
                 ' carrying the DMS document as its attachment.
                 s.WaitFor(Function() shown() IsNot Nothing AndAlso shown() IsNot instruction)
                 Dim made As Outlook.MailItem = shown()
                 Assert.Equal("Offerte.txt", made.Attachments(1).FileName)
                 Assert.Equal(File.ReadAllText(s.Dms("Projects", "Offerte.txt")), Session.Content(made.Attachments(1)))
                 s.App.OpenInspector(again)
                 ' The condition holds at once; after this wait the active window must still show
                 ' the mail made from the first instruction, so the copy opened no second mail.
                 s.WaitFor(Function() True)
                 Assert.Same(made, shown())
                 ' The handled copy must be gone from both the inbox and Deleted Items.
                 Assert.DoesNotContain(again, s.Inbox.Items.Cast(Of Object)())
                 Assert.DoesNotContain(again, s.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems).Items.Cast(Of Object)())
                 made.Close(Outlook.OlInspectorClose.olDiscard)
             End Sub)
    End Sub

    ''' <summary>
    ''' Pasting a mail into the inbox subfolder Projecten must save it as a .msg into the DMS folder
    ''' Projects, report Saving messages, and mark the pasted item with a category.
    ''' </summary>
    <Fact>
    Public Sub Job13_LinkedFolder()
        s.Ui(Sub()
                 Dim linked = s.Inbox.Folders("Projecten")
                 s.Explorer.PasteItems({s.Mail("Vergadering volgende week")}, linked)
                 s.WaitFor(Function() File.Exists(s.Dms("Projects", "Vergadering volgende week.msg")))
                 Assert.Contains("Saving messages", s.Messages)
                 ' Items(1) is the first item of the folder, which holds only the pasted mail
                 ' here.
                 Assert.Equal("Oranje categorie", linked.Items(1).Categories)
             End Sub)
    End Sub

    ''' <summary>
    ''' The first child of Projects, Project Alpha, must show its two subfolders; double-clicking it
    ''' must open the DMS page for that folder. The bottom button hides the general tree, and the
    ''' top button brings it back while hiding the case tree.
    ''' </summary>
    <Fact>
    Public Sub Job14_PaneFavourites()
        s.Ui(Sub()
                 Dim pane As UserControlOpenIMSAdvanced = s.Pane.Control
                 Dim alpha = pane.TreeViewAlg.Nodes(0).Nodes(0)
                 Assert.Equal("Project Alpha", alpha.Text)
                 Assert.Equal({"Correspondentie", "Offertes"}, alpha.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                 Session.Opened.Clear()
                 ' Opened is cleared just before, so Single below sees only this double-click's
                 ' URL.
                 Session.Raise(pane.TreeViewAlg, "OnNodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(alpha, MouseButtons.Left, 2, 0, 0))
                 Assert.StartsWith("http://127.0.0.1:" & s.Port & "/openims/openims.php?mode=dms&currentfolder=", Session.Opened.Single())
                 Assert.EndsWith("f000000000000000000000003", Session.Opened.Single())
                 Session.Raise(pane.ButtonBottom, "OnClick", EventArgs.Empty) ' the click itself, whatever state other jobs left the window in
                 Assert.False(pane.PanelCenterAlg.Visible)
                 Session.Raise(pane.ButtonTop, "OnClick", EventArgs.Empty)
                 Assert.True(pane.PanelCenterAlg.Visible)
                 Assert.False(pane.PanelCenterSpec.Visible)
             End Sub)
    End Sub

    ''' <summary>
    ''' The case tree follows the selected mail's sender: none for one sender, two cases for
    ''' another. The top button at the end restores the general tree that Job16 drops onto.
    ''' </summary>
    <Fact>
    Public Sub Job15_PaneContactCases()
        s.Ui(Sub()
                 Dim pane As UserControlOpenIMSAdvanced = s.Pane.Control
                 s.Explorer.SelectItems({s.Mail("Planning project Dorpsstraat")})
                 Session.Raise(pane.ButtonBottom, "OnClick", EventArgs.Empty)
                 Assert.Empty(pane.TreeViewSpec.Nodes)
                 s.Explorer.SelectItems({s.Mail("Aanvraag offerte nieuwbouw")})
                 Assert.Equal({"Klant BV", "Project Beta"}, pane.TreeViewSpec.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                 Assert.Equal({"Contracten", "Correspondentie"}, pane.TreeViewSpec.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                 ' A case hovered while the server can't be reached: the failure is told, not thrown.
                 Dim server = Session.Setting("Server")
                 ' Port 1 on the local host gives a server that can't be reached; the partial case
                 ' tree makes hovering ask that server.
                 Session.SetSetting("Server", "127.0.0.1:1")
                 s.Addin.usePartialCasetree = True
                 ' Cleared so that Single counts only the message about the failed hover.
                 s.Messages.Clear()
                 Try
                     Session.Raise(pane.TreeViewSpec, "OnNodeMouseHover", New TreeNodeMouseHoverEventArgs(pane.TreeViewSpec.Nodes(1)))
                 Finally
                     ' Restored in Finally, so an exception from the hover can't leave a broken
                     ' server address for the later jobs.
                     s.Addin.usePartialCasetree = False
                     Session.SetSetting("Server", server)
                 End Try
                 Assert.Single(s.Messages)
                 ' A sender whose address holds an apostrophe gets the cases of that address (none).
                 Dim quoted As Outlook.MailItem = s.Inbox.Items.Add()
                 quoted.SenderEmailAddress = "o'neil@example.com"
                 quoted.Save()
                 s.Explorer.SelectItems({quoted})
                 Assert.Empty(pane.TreeViewSpec.Nodes)
                 Session.Raise(pane.ButtonTop, "OnClick", EventArgs.Empty)
             End Sub)
    End Sub

    ''' <summary>
    ''' A dragged attachment is dropped on the Algemeen folder of the pane and saved there alone,
    ''' and its mail is marked. A desktop file must not be taken, and in a pane without a button bar
    ''' a dragged mail targets the folder under the pointer.
    ''' </summary>
    <Fact>
    Public Sub Job16_DragToPane()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.Mail("Offerte herzien")})
                 Dim pane As UserControlOpenIMSAdvanced = s.Pane.Control
                 Dim target = pane.TreeViewAlg.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "Algemeen").Bounds
                 ' Laid out like a FILEGROUPDESCRIPTOR: a 4-byte count (1 file) followed by one
                 ' 332-byte FILEDESCRIPTORA, whose file name starts 72 bytes in; that gives offset
                 ' 4 + 72 = 76 and length 4 + 332 = 336, which is what an array bound of 335
                 ' holds.
                 Dim descriptor(335) As Byte ' as the mail client describes one dragged attachment
                 descriptor(0) = 1
                 Text.Encoding.ASCII.GetBytes("Voorwaarden.txt").CopyTo(descriptor, 76)
                 Dim data As New DataObject()
                 data.SetData("FileGroupDescriptor", New MemoryStream(descriptor))
                 Dim origin = pane.PointToScreen(pane.Location)
                 s.Answer(Of toDMSForm)(Sub(f) f.btnOk.PerformClick())
                 ' Drop points are screen coordinates: the pane's screen position, plus the node's
                 ' place in the tree, plus the height of the button bar above the tree.
                 Session.Raise(pane.TreeViewAlg, "OnDragDrop", New DragEventArgs(data, 0, origin.X + target.X + 2, origin.Y + pane.PanelButtons.Height + 8 + target.Y + 2, DragDropEffects.Copy, DragDropEffects.Copy))
                 s.WaitFor(Function() File.Exists(s.Dms("Algemeen", "Voorwaarden.txt")))
                 ' Only the dropped file may be in Algemeen; the desktop drop below must not add a
                 ' second one.
                 Assert.Single(Directory.GetFiles(s.Dms("Algemeen")))
                 Assert.Equal("Blauwe categorie", s.Mail("Offerte herzien").Categories)
                 ' A file from the desktop is not taken.
                 Session.Raise(pane.TreeViewAlg, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {"/tmp/Voorwaarden.txt"}), 0, origin.X + target.X + 2, origin.Y + pane.PanelButtons.Height + 8 + target.Y + 2, DragDropEffects.Copy, DragDropEffects.Copy))
                 ' A pane without its button bar ("general"): the mail is dropped on the pointed folder.
                 Dim general As New UserControlOpenIMSAdvanced(s.Addin.toolkit, s.Addin, "general") With {.Dock = DockStyle.Fill}
                 ' The extra pane gets a form and is shown before LoadData, so it has a real place
                 ' on screen for the drop point.
                 Dim box As New Form
                 box.Controls.Add(general)
                 box.Show()
                 general.LoadData()
                 Dim folder = general.TreeViewAlg.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "Algemeen")
                 Dim corner = general.PointToScreen(general.Location), saved = ""
                 ' The handler records which folder the dialog was given and then cancels, so
                 ' nothing is saved; saved starts empty, so the wait ends once the dialog has
                 ' appeared.
                 s.Answer(Of toDMSForm)(Sub(f)
                                            saved = f.saveTo
                                            f.btnCancel.PerformClick()
                                        End Sub)
                 ' The Y offset has no button-bar height here, since this pane has none.
                 Session.Raise(general.TreeViewAlg, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.Text, "Offerte herzien"), 0, corner.X + folder.Bounds.X + 2, corner.Y + 8 + folder.Bounds.Y + 2, DragDropEffects.Copy, DragDropEffects.Copy))
                 s.WaitFor(Function() saved <> "")
                 Assert.Equal(folder.Name, saved)
                 box.Close()
             End Sub)
    End Sub

    ''' <summary>
    ''' Two quick saves must both be counted as running, and the status window must show progress.
    ''' Closing it mid-transfer must report the transfer client and leave fewer than two new .msg
    ''' files. A later application exit must not be blocked.
    ''' </summary>
    <Fact>
    Public Sub Job17_StatusWindow()
        s.Ui(Sub()
                 Dim toolkit = s.Addin.toolkit
                 Dim before = s.Files()
                 s.Explorer.SelectItems({s.Mail("Offerte herzien")})
                 Dim status = toolkit.getForm()
                 ' Only text written after this point is searched, since the status window keeps
                 ' its text from earlier jobs.
                 Dim start = status.TextBox1.TextLength
                 Button(s.Explorer.CommandBars("OpenIMS"), "MailToDMS").Execute()
                 Button(s.Explorer.CommandBars("OpenIMS"), "MailToDMS").Execute()
                 Assert.Equal(2, toolkit.getAantalThreads())
                 ' With idle set to False, the wait does not hold for idleness, so it can catch
                 ' the window while both transfers still run.
                 s.WaitFor(Function() status.TextBox1.Text.Substring(start).Contains("to go"), idle:=False)
                 Assert.True(status.Visible)
                 status.Close()
                 s.WaitFor(Function() True, 10)
                 Assert.Contains("OpenIMS Outlook Transfer Client", s.Messages)
                 Assert.True(Added(before, ".msg").Count < 2)
                 ' An exit from the application must not be cancelled by the status window, even
                 ' after the transfers were stopped.
                 Dim closing As New FormClosingEventArgs(CloseReason.ApplicationExitCall, False)
                 Session.Raise(status, "OnFormClosing", closing)
                 Assert.False(closing.Cancel)
             End Sub)
    End Sub

    ''' <summary>
    ''' The first start wrote the log. A second server whose settings reply also carries
    ''' disableOutlookLogging, for example ok; becoming ok;disableOutlookLogging;, is started in a
    ''' fresh folder for a new launch; the log must then be gone and stay gone through quitting.
    ''' </summary>
    <Fact>
    Public Sub Job18_Logging()
        s.Ui(Sub()
                 Dim log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenIMS", "OutlookIntegration.log")
                 Assert.Contains("Plugin has started", File.ReadAllText(log))
                 Dim seed = File.ReadAllText(Path.Combine(Session.Out, "seed.txt")).Replace("settings|jan|ok;", "settings|jan|ok;disableOutlookLogging;")
                 Session.SetSetting("Server", "127.0.0.1:" & s.StartServer(seed, Session.NewDir()))
                 Try
                     s.Launch()
                 Finally
                     ' Put back in Finally, so Job19 and any rerun talk to the original server
                     ' even if launching fails.
                     Session.SetSetting("Server", "127.0.0.1:" & s.Port)
                 End Try
                 Assert.False(File.Exists(log))
                 s.App.RaiseQuit()
                 Assert.False(File.Exists(log))
             End Sub)
    End Sub

    ''' <summary>
    ''' AddInRuntime.Unload runs the add-in's Unload and so raises its Shutdown; handling that must
    ''' remove the OpenIMS command bar from the explorer.
    ''' </summary>
    <Fact>
    Public Sub Job19_Shutdown()
        s.Ui(Sub()
                 Assert.Contains("OpenIMS", s.Explorer.CommandBars.Cast(Of CommandBar)().Select(Function(b) b.Name))
                 AddInRuntime.Unload(s.Addin)
                 Assert.DoesNotContain("OpenIMS", s.Explorer.CommandBars.Cast(Of CommandBar)().Select(Function(b) b.Name))
             End Sub)
    End Sub
End Class
