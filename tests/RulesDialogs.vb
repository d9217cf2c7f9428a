' Rules of the dialogs the jobs rest on, the folder rights replies, instruction mails and the pane's loading of
' cases.
Imports System.IO
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Outlook_Integration2010

<TestCaseOrderer("Tests.ByName", "Tests")>
Public Class DialogRules
    Inherits RuleTests

    Public Sub New(session As RulesSession)
        MyBase.New(session)
    End Sub

    Private Function Folder() As DestinationFolder
        Dim f = s.Addin.toolkit.getDestFolder()
        f.addin = s.Addin
        f.updateRecentFolders2()
        f.Show()
        Return f
    End Function

    ''' <summary>DestinationFolder lists the attachments of the selected mails (checked with
    ''' attachmentscheckedbydefault) under the keys toDMS looks up (place in the selection, every item counting): a
    ''' renamed one is filed under its new name, an unchecked one not at all; the metadata fields and the category go
    ''' into its manifest.</summary>
    <Fact>
    Public Sub DestinationFolder_RenamedAndUnchecked()
        s.Ui(Sub()
                 Dim contact = s.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Items(1)
                 s.Explorer.SelectItems({contact, s.Mail("Aanvraag offerte nieuwbouw"), s.Mail("Planning project Dorpsstraat")})
                 Dim dir = s.Staged(Sub()
                                        s.Addin.AttachmentsCheckedByDefault = True
                                        Dim f = Folder()
                                        Try
                                            f.setSelection(s.Explorer.Selection)
                                        Finally
                                            s.Addin.AttachmentsCheckedByDefault = False
                                        End Try
                                        Assert.Equal({"Aanvraag.txt", "Plattegrond.png", "Planning.csv"}, f.clbAttachments.Items.Cast(Of String)())
                                        Assert.Equal(3, f.clbAttachments.CheckedItems.Count)
                                        f.clbAttachments.SelectedIndex = 0
                                        f.txtAttachmentName.Text = "Aanvraag herzien.txt"
                                        f.clbAttachments.SetItemChecked(2, False)
                                        f.cboMode.SelectedIndex = 2
                                        f.pnlFields.Controls("Kenmerk").Text = "K-17"
                                        f.cboCategory.Text = "Offerte"
                                        f.lstRecentFolders.SelectedItem = "Contracten"
                                        f.btnOk.PerformClick()
                                        s.WaitFor(Function() True)
                                    End Sub)
                 Dim m = RulesSession.Manifests(dir).Values.Single()
                 Assert.Equal({"Aanvraag herzien", "txt", RulesSession.FolderId(9)}, {"NAME", "TYPE", "TARGETDIR"}.Select(Function(k) RulesSession.Value(m, k)))
                 Assert.Contains(New KeyValuePair(Of String, String)("Kenmerk", "K-17"), m)
                 Assert.Contains(New KeyValuePair(Of String, String)("CATEGORY", "Offerte"), m)
             End Sub)
    End Sub

    ''' <summary>DestinationFolder adds a subfolder only to a chosen folder, with a name, where checkFolderRights
    ''' allows it; the new folder heads the recent list and is chosen.</summary>
    <Fact>
    Public Sub DestinationFolder_NewSubfolderOnlyWithRights()
        s.Ui(Sub()
                 Dim f = Folder()
                 Dim recent = f.lstRecentFolders.Items.Count
                 Dim denying As New Listener(Function(form) If(form.Contains("command=outlook_checkrights_folder"), "deny", "ok:" & RulesSession.FolderId(99)))
                 f.txtNewFolder.Text = "Nieuw"
                 f.btnNewFolder.PerformClick()
                 f.tvFolders.SelectedNode = f.tvFolders.Nodes.Add(RulesSession.FolderId(11), "Archief")
                 s.UseServer(denying.Server)
                 Try
                     f.btnNewFolder.PerformClick()
                 Finally
                     s.UseServer()
                 End Try
                 f.lstRecentFolders.SelectedItem = "Contracten"
                 f.txtNewFolder.Text = " "
                 f.btnNewFolder.PerformClick()
                 Assert.Equal(recent, f.lstRecentFolders.Items.Count)
                 Assert.Equal({"command=outlook_checkrights_folder&folder=" & RulesSession.FolderId(11)}, denying.Requests.Select(Function(r) r.Split("&"c)(1) & "&" & r.Split("&"c)(2)))
                 f.txtNewFolder.Text = "Nieuw"
                 f.btnNewFolder.PerformClick()
                 Assert.Equal({"Nieuw", "0", ""}, {CStr(f.lstRecentFolders.Items(0)), f.lstRecentFolders.SelectedIndex.ToString(), f.txtNewFolder.Text})
                 f.Close()
                 Assert.Empty(Directory.GetDirectories(s.Dms("Archief")))
                 Assert.True(Directory.Exists(s.Dms("Klanten", "Klant BV", "Contracten", "Nieuw")))
             End Sub)
    End Sub

    ''' <summary>checkFolderRights gives "allow" and addDmsFolder "failed" for an empty reply; addDmsFolder escapes
    ''' &amp; and + (encodeTheString), so the server makes the folder under its whole name, and passes a refusal on.</summary>
    <Fact>
    Public Sub FolderRights_Replies()
        s.Ui(Sub()
                 Dim empty As New Listener("")
                 s.UseServer(empty.Server)
                 Try
                     Assert.Equal("allow", s.Addin.checkFolderRights(RulesSession.FolderId(11)))
                     Assert.Equal("failed", s.Addin.addDmsFolder(RulesSession.FolderId(2), "R&D + QA", "R&D + QA"))
                     Assert.Contains("&shorttitle=R%26D %2B QA&longtitle=R%26D %2B QA&", empty.Requests(1))
                 Finally
                     s.UseServer()
                 End Try
                 Assert.StartsWith("ok:", s.Addin.addDmsFolder(RulesSession.FolderId(2), "R&D + QA", "R&D + QA"))
                 Assert.True(Directory.Exists(s.Dms("Projects", "R&D + QA")))
                 Assert.StartsWith("error", s.Addin.addDmsFolder(RulesSession.FolderId(11), "Nieuw", "Nieuw"))
             End Sub)
    End Sub

    ''' <summary>DestinationOnMetadata: Ok does nothing while a required field it asks is empty; a required field it
    ''' does not ask and an empty optional one don't block.</summary>
    <Fact>
    Public Sub DestinationOnMetadata_RequiredFieldsBlockOk()
        s.Ui(Sub()
                 Dim mail = s.NewMail("Verslag verplicht")
                 s.Addin.ProcessSentItemsRequiredFields = "Dossier"
                 s.Addin.ProcessPlaceByMetadataRequiredFields = "Onbekend"
                 Try
                     Dim d = s.Addin.toolkit.getDestOnMeta()
                     d.addin = s.Addin
                     d.setEmail(mail)
                     d.Show()
                     Assert.Equal({"Dossier", "Kenmerk"}, d.pnlFields.Controls.OfType(Of TextBox)().Select(Function(t) t.Name))
                     d.pnlFields.Controls("Kenmerk").Text = "K-1"
                     d.btnOk.PerformClick()
                     Assert.True(d.Visible)
                     Assert.Equal(0, s.Addin.toolkit.getAantalThreads())
                     d.pnlFields.Controls("Kenmerk").Text = ""
                     d.pnlFields.Controls("Dossier").Text = "Project Beta"
                     d.btnOk.PerformClick()
                     Assert.False(d.Visible)
                     s.WaitFor(Function() File.Exists(s.Dms("Projects", "Project Beta", "Verslag verplicht.msg")))
                 Finally
                     s.Addin.ProcessSentItemsRequiredFields = ""
                     s.Addin.ProcessPlaceByMetadataRequiredFields = ""
                 End Try
             End Sub)
    End Sub

    ''' <summary>IntelligentLocation: a DMS document gives retfile, a folder retfolder (the other stays Nothing);
    ''' Cancel gives neither; Ok without a choice keeps the dialog open.</summary>
    <Fact>
    Public Sub IntelligentLocation_FileOrFolder()
        s.Ui(Sub()
                 Dim att = s.Mail("Offerte herzien").Attachments(1)
                 Dim pick = Function(item As String, ok As Boolean) As IntelligentLocation
                                Dim f As New IntelligentLocation(s.Addin.toolkit, att, s.Addin)
                                f.Show()
                                If item IsNot Nothing Then f.lstLocations.SelectedItem = item
                                If ok Then f.btnOk.PerformClick() Else f.btnCancel.PerformClick()
                                Return f
                            End Function
                 Dim open = pick(Nothing, True)
                 Assert.Equal({"True", Nothing, Nothing}, {open.Visible.ToString(), open.retfile, open.retfolder})
                 open.Close()
                 Dim file = pick("New version of Offerte.txt (Projects)", True), folder = pick("Folder Klant BV", True), cancel = pick("Folder Klant BV", False)
                 Assert.Equal({"doc0001", Nothing, Nothing, RulesSession.FolderId(8), Nothing, Nothing},
                              {file.retfile, file.retfolder, folder.retfile, folder.retfolder, cancel.retfile, cancel.retfolder})
             End Sub)
    End Sub

    ''' <summary>toDMSForm: a dropped attachment ("document") files only the attachment of that name
    ''' (dragdropItemName), without asking a mode; a dropped mail files as the mode chosen.</summary>
    <Fact>
    Public Sub ToDMSForm_DragDropItemName()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.NewMail("Twee bijlagen", "Bijlage A.txt", "Bijlage B.txt")})
                 Dim f As New toDMSForm(s.Addin.toolkit, s.Addin, "document", Drawing.Point.Empty) With {.saveTo = RulesSession.FolderId(1)}
                 f.Show()
                 f.dragdropItemName = "Bijlage B.txt"
                 Assert.False(f.cboMode.Visible)
                 f.btnOk.PerformClick()
                 s.WaitFor(Function() File.Exists(s.Dms("Algemeen", "Bijlage B.txt")))
                 Assert.False(File.Exists(s.Dms("Algemeen", "Bijlage A.txt")))
                 f = New toDMSForm(s.Addin.toolkit, s.Addin, "email", Drawing.Point.Empty) With {.saveTo = RulesSession.FolderId(5)}
                 f.Show()
                 f.cboMode.SelectedIndex = 2
                 f.btnOk.PerformClick()
                 Dim offertes = s.Dms("Projects", "Project Alpha", "Offertes")
                 s.WaitFor(Function() Directory.GetFiles(offertes).Length = 2)
                 Assert.Equal({"Bijlage A.txt", "Bijlage B.txt"}, Directory.GetFiles(offertes).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) x))
             End Sub)
    End Sub

    ''' <summary>Instruction mails: nothing runs with DisableNewInspector "yes"; an instruction runs once (documents,
    ''' subject and To from its lines) and its mail can't be opened again; another mail with the same body is marked
    ''' "to be deleted", deleted and purged from Deleted Items, where cleanUpRecycleBin leaves every other mail.</summary>
    <Fact>
    Public Sub Instructions_RunOnceRepeatsPurged()
        s.Ui(Sub()
                 Dim deleted = s.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
                 Dim instruction = Function(subject As String, body As String) As Outlook.MailItem
                                       Dim m = s.NewMail(subject)
                                       m.To = "OpenIMSInstructionFile"
                                       m.Body = body
                                       Return m
                                   End Function
                 Dim other = s.NewMail("to be deleted"), old = instruction("Oude instructie", "document=doc0001")
                 other.Delete()
                 old.Delete()
                 Dim title = "Contract " & Guid.NewGuid().ToString("N")
                 Dim text = "document=doc0002,Contract 2024.txt" & vbCrLf & "subject=" & title & vbCrLf & "to=klant@example.com"
                 Dim first = instruction("Instructie", text), again = instruction("Instructie", text)
                 Dim made = Function() s.App.Inspectors.Cast(Of Outlook.Inspector)().Select(Function(i) i.CurrentItem).Where(Function(i) i.Subject = title).ToList()
                 Session.SetSetting("DisableNewInspector", "yes")
                 s.Addin.toolkit.GetSettings()
                 Try
                     s.App.OpenInspector(first).Close(Outlook.OlInspectorClose.olDiscard)
                     s.WaitFor(Function() True)
                     Assert.Equal("Instructie", first.Subject)
                 Finally
                     Session.SetSetting("DisableNewInspector", "")
                     s.Addin.toolkit.GetSettings()
                 End Try
                 s.App.OpenInspector(first)
                 s.WaitFor(Function() made().Count = 1)
                 Assert.Equal({"klant@example.com", "Contract 2024.txt"}, {CStr(made()(0).To), CStr(made()(0).Attachments(1).FileName)})
                 Assert.Null(s.App.OpenInspector(first))
                 s.App.OpenInspector(again)
                 s.WaitFor(Function() True)
                 Assert.DoesNotContain(again, s.Inbox.Items.Cast(Of Object)())
                 Assert.Equal(New Object() {other, old}, deleted.Items.Cast(Of Object)().Where(Function(i) i Is other OrElse i Is old OrElse i Is again))
                 Assert.Single(made())
                 made()(0).Close(Outlook.OlInspectorClose.olDiscard)
             End Sub)
    End Sub

    ''' <summary>Started with only an instruction mail's window open (no main window), the add-in carries out that
    ''' instruction and keeps the instruction mail from opening again.</summary>
    <Fact>
    Public Sub Instructions_StartupWithoutMainWindow()
        s.Ui(Sub()
                 Try
                     s.Hear(Nothing)
                     s.App = Outlook.Application.Start(s.Mailbox)
                     Dim instruction = s.Inbox.Items.Cast(Of Object)().First(Function(i) i.To = "OpenIMSInstructionFile")
                     s.App.OpenInspector(instruction)
                     s.Addin = CType(AddInRuntime.Load(GetType(ThisAddIn).Assembly, s.App), ThisAddIn)
                     Dim shown = Function() s.App.ActiveInspector()?.CurrentItem
                     s.WaitFor(Function() shown() IsNot Nothing AndAlso shown() IsNot instruction)
                     Assert.Equal("Offerte.txt", shown().Attachments(1).FileName)
                     Assert.Null(s.App.OpenInspector(instruction))
                     shown().Close(Outlook.OlInspectorClose.olDiscard)
                 Finally
                     s.Relaunch()
                 End Try
             End Sub)
    End Sub

    ''' <summary>The pane's DoLoadData: with useslowcontactpanel the "name,id" list of the sender's cases, each case
    ''' then loaded a level deep (a subfolder with subfolders of its own left to load: its id plus "root"); without
    ''' cases an empty, disabled tree under the "no cases" label; the favourites likewise.</summary>
    <Fact>
    Public Sub Pane_CasesListAndNone()
        s.Ui(Sub()
                 Dim pane As UserControlOpenIMSAdvanced = s.Pane.Control
                 Dim names = Function(nodes As TreeNodeCollection) nodes.Cast(Of TreeNode)().Select(Function(n) n.Text)
                 Dim none As New Listener("")
                 pane.PanelCenterSpec.Visible = True
                 s.Addin.useSlowContactPanel = True
                 Try
                     s.Addin.addDmsFolder(RulesSession.FolderId(9), "Lopend", "Lopend")
                     pane.loadContact("Vraag", "Klant BV", "klant@example.com")
                     Assert.Equal({"Klant BV", "Project Beta"}, names(pane.TreeViewSpec.Nodes))
                     Assert.Equal({"Contracten", "Correspondentie"}, names(pane.TreeViewSpec.Nodes(0).Nodes))
                     Assert.Equal({RulesSession.FolderId(9) & "root", "0"}, {pane.TreeViewSpec.Nodes(0).Nodes(0).Name, pane.TreeViewSpec.Nodes(0).Nodes(0).Nodes.Count.ToString()})
                     Assert.Equal({True, False}, {pane.TreeViewSpec.Enabled, pane.LabelNoCaseSpec.Visible})
                     pane.loadContact("Vraag", "Piet Pieters", "piet@example.com")
                     Assert.Empty(pane.TreeViewSpec.Nodes)
                     Assert.Equal({False, True}, {pane.TreeViewSpec.Enabled, pane.LabelNoCaseSpec.Visible})
                     s.UseServer(none.Server)
                     pane.LoadData()
                     Assert.Empty(pane.TreeViewAlg.Nodes)
                     Assert.True(pane.LabelNoCaseAlg.Visible)
                 Finally
                     s.UseServer()
                     s.Addin.useSlowContactPanel = False
                     pane.PanelCenterSpec.Visible = False
                     pane.LoadData()
                 End Try
                 Assert.Equal({"Projects", "Algemeen"}, names(pane.TreeViewAlg.Nodes))
                 Assert.False(pane.LabelNoCaseAlg.Visible)
             End Sub)
    End Sub
End Class
