' Rules of toDMS: what each mode stages and the filters on it, the manifests, and how the server's
' reply to outlook_process_clipboard is handled. The staged files are read where toDMS left them (RulesSession.Staged).
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Outlook_Integration2010

<TestCaseOrderer("Tests.ByName", "Tests")>
Public Class ToDMSRules
    Inherits RuleTests

    Public Sub New(session As RulesSession)
        MyBase.New(session)
    End Sub

    ''' <summary>UploadSelectedMailsTo's modes on a mail with a text file, an image and an attached mail (type 5, filed
    ''' with ".msg" added): 0 the mail with its attachments, 1 the same and the original deleted, 2 the attachments
    ''' only, 3 both with the mail stripped (kept with ignorestripattachments), 4 the mail stripped. Images are left out
    ''' unless ignoreimageattachments is "no"; the original keeps its attachments and gets the category of the mode's
    ''' flag colour (none with retainsetcategory).</summary>
    <Theory>
    <InlineData(0, "", "Modus 0.msg", True, "Rode categorie")>
    <InlineData(1, "", "Modus 1.msg", True, "Groene categorie")>
    <InlineData(2, "", "Doorgestuurd.msg|Notitie.txt", False, "Blauwe categorie")>
    <InlineData(2, "images", "Doorgestuurd.msg|Foto.png|Notitie.txt", False, "Blauwe categorie")>
    <InlineData(3, "", "Doorgestuurd.msg|Modus 3.msg|Notitie.txt", False, "Gele categorie")>
    <InlineData(3, "keep", "Doorgestuurd.msg|Modus 3.msg|Notitie.txt", True, "Gele categorie")>
    <InlineData(4, "retain", "Modus 4.msg", False, "")>
    Public Sub Modes_WhatIsStaged(mode As Integer, flags As String, staged As String, withAttachments As Boolean, category As String)
        s.Ui(Sub()
                 Dim a = s.Addin
                 Dim mail = s.NewMail("Modus " & mode, "Notitie.txt", "Foto.png", "Doorgestuurd")
                 s.Explorer.SelectItems({mail})
                 a.ignoreImageAttachments = Not flags.Contains("images")
                 a.ignoreStripAttachments = flags.Contains("keep")
                 a.retainSetCategory = flags.Contains("retain")
                 Dim dir As String
                 Try
                     Dim td As New toDMS With {.indexMode = mode, .saveTo = RulesSession.FolderId(1)}
                     dir = s.Staged(Sub() s.Run(td.getThread(s.Explorer.Selection, 4, a.toolkit)))
                 Finally
                     a.ignoreImageAttachments = True
                     a.ignoreStripAttachments = False
                     a.retainSetCategory = False
                 End Try
                 Assert.Equal(staged, RulesSession.StagedNames(dir))
                 Dim copy = RulesSession.Manifests(dir).Where(Function(m) RulesSession.Value(m.Value, "NAME") = mail.Subject).Select(Function(m) Path.ChangeExtension(m.Key, ".msg")).SingleOrDefault()
                 If copy IsNot Nothing Then Assert.Equal(withAttachments, File.ReadAllText(copy).Contains("Attachment: Notitie.txt"))
                 Dim deleted = s.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
                 Assert.Same(If(mode = 1, deleted, s.Inbox), mail.Parent)
                 Assert.Equal(3, mail.Attachments.Count)
                 Assert.Equal(category, mail.Categories)
             End Sub)
    End Sub

    ''' <summary>addcodetosubject: a filed mail gets " [[md5 of its subject]]", on the original and the staged copy,
    ''' once: a subject holding "[[" gets no second code.</summary>
    <Fact>
    Public Sub AddCodeToSubject_Once()
        s.Ui(Sub()
                 Dim mail = s.NewMail("Code test")
                 Dim code = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("Code test")).Select(Function(b) b.ToString("x2")))
                 s.Explorer.SelectItems({mail})
                 s.Addin.AddCodeToSubject = True
                 Try
                     For i = 1 To 2
                         Dim td As New toDMS With {.indexMode = 4, .saveTo = RulesSession.FolderId(1)}
                         Dim dir = s.Staged(Sub() s.Run(td.getThread(s.Explorer.Selection, 4, s.Addin.toolkit)))
                         Assert.Equal("Code test [[" & code & "]].msg", RulesSession.StagedNames(dir))
                         Assert.Equal("Code test [[" & code & "]]", mail.Subject)
                     Next
                 Finally
                     s.Addin.AddCodeToSubject = False
                 End Try
             End Sub)
    End Sub

    ''' <summary>writemanifest: the keys in their order, each followed by one value line; the INV dates as
    ''' yyyy-MM-dd HH:mm:ss, the recipients' addresses, the mail's categories, TARGETDIR, the body as base64 of its
    ''' UTF-8 bytes, then the metadata fields.</summary>
    <Fact>
    Public Sub Manifest_Mail()
        s.Ui(Sub()
                 Dim mail = s.NewMail("Manifest test", "Notitie.txt")
                 mail.CC = "Piet Pieters <piet@example.com>"
                 mail.Categories = "Klant"
                 s.Explorer.SelectItems({mail})
                 Dim td As New toDMS With {.indexMode = 0, .saveTo = RulesSession.FolderId(9), .metadatafields = New Hashtable From {{"Kenmerk", "K-17"}}}
                 Dim m = RulesSession.Manifests(s.Staged(Sub() s.Run(td.getThread(s.Explorer.Selection, 4, s.Addin.toolkit)))).Values.Single()
                 Assert.Equal({"PLUGINTYPE", "TYPE", "NAME", "SUBJECT", "DATERECEIVED", "DATERECEIVEDINV", "DATESENT", "DATESENTINV", "SENDER", "SENDEREMAIL",
                               "TO", "TOEMAIL", "CC", "CCEMAIL", "BCC", "BCCEMAIL", "CATEGORY", "TARGETDIR", "BODY", "Kenmerk"}, m.Select(Function(p) p.Key))
                 Assert.Equal({"Outlook", "msg", "Manifest test", "Manifest test", "2024-05-13 09:13:00", "2024-05-13 09:12:00", "Klant BV", "klant@example.com",
                               "Jan Jansen; piet@example.com", "jan@example.com; piet@example.com", "Piet Pieters", "piet@example.com", "", "", "Klant",
                               RulesSession.FolderId(9), "K-17"},
                              {"PLUGINTYPE", "TYPE", "NAME", "SUBJECT", "DATERECEIVEDINV", "DATESENTINV", "SENDER", "SENDEREMAIL", "TO", "TOEMAIL", "CC", "CCEMAIL",
                               "BCC", "BCCEMAIL", "CATEGORY", "TARGETDIR", "Kenmerk"}.Select(Function(k) RulesSession.Value(m, k)))
                 Assert.Equal(mail.Body, Text.Encoding.UTF8.GetString(Convert.FromBase64String(RulesSession.Value(m, "BODY"))))
             End Sub)
    End Sub

    ''' <summary>A mail or an attachment filed at a place IntelligentLocation gave: the manifest names it as TARGET with
    ''' TARGETTYPE folder or file instead of TARGETDIR, and carries no body; a mail's NAME is its whole subject (dots
    ''' included) with TYPE msg.</summary>
    <Theory>
    <InlineData(False, "folder")>
    <InlineData(False, "file")>
    <InlineData(True, "folder")>
    <InlineData(True, "file")>
    Public Sub Manifest_TargetAndType(wholeMail As Boolean, kind As String)
        s.Ui(Sub()
                 Dim mail = s.NewMail("Offerte v2.1 herzien", "Notitie.txt")
                 Dim target = If(kind = "folder", RulesSession.FolderId(9), "doc0002")
                 Dim folder = If(kind = "folder", target, ""), file = If(kind = "file", target, "")
                 Dim td As New toDMS
                 Dim job = If(wholeMail, td.getThread(mail, folder, file, s.Addin.toolkit), td.getThread(mail.Attachments(1), folder, file, s.Addin.toolkit))
                 Dim m = RulesSession.Manifests(s.Staged(Sub() s.Run(job))).Values.Single()
                 Assert.Equal({If(wholeMail, "Offerte v2.1 herzien", "Notitie"), If(wholeMail, "msg", "txt"), "klant@example.com", target, kind},
                              {"NAME", "TYPE", "SENDEREMAIL", "TARGET", "TARGETTYPE"}.Select(Function(k) RulesSession.Value(m, k)))
                 Assert.Equal({"TARGET", "TARGETTYPE"}, m.Select(Function(p) p.Key).Skip(m.Count - 2))
                 Assert.DoesNotContain("TARGETDIR", m.Select(Function(p) p.Key))
                 Assert.DoesNotContain("BODY", m.Select(Function(p) p.Key))
             End Sub)
    End Sub

    ''' <summary>The attachments of the selection: a name without a dot is all NAME with an empty TYPE, and the
    ''' attachments after it are staged too.</summary>
    <Fact>
    Public Sub Attachments_NameWithoutDot()
        s.Ui(Sub()
                 s.Explorer.SelectItems({s.NewMail("Zonder punt", "LEESMIJ", "Notitie.txt")})
                 Dim dir = s.Staged(Sub() s.Run(New toDMS().getThread(s.Explorer.Selection, 1, s.Addin.toolkit)))
                 Assert.Equal("LEESMIJ.|Notitie.txt", RulesSession.StagedNames(dir))
             End Sub)
    End Sub

    ''' <summary>processServerSide: a reply listing skipped files before " ok" is shown ("Overgeslagen items") and the
    ''' job ends well; a reply without "ok" (a wrong session key) raises, so mode 1 keeps the original mail, which the
    ''' same job deletes once the server confirms.</summary>
    <Fact>
    Public Sub ServerReply_SkippedShownFailureRaises()
        s.Ui(Sub()
                 Dim tk = s.Addin.toolkit, status = tk.getForm()
                 Dim mail = s.NewMail("Naar archief", "Notitie.txt")
                 s.Explorer.SelectItems({mail})
                 Dim errors = status.errors.Count, start = status.TextBox1.TextLength
                 s.Messages.Clear()
                 Dim td As New toDMS With {.indexMode = 2, .saveTo = RulesSession.FolderId(11)}
                 s.Run(td.getThread(s.Explorer.Selection, 4, tk))
                 s.WaitFor(Function() status.TextBox1.Text.Substring(start).Contains("Files saved succefully"))
                 Assert.Equal({"Overgeslagen items"}, s.Messages)
                 Assert.Equal(errors, status.errors.Count)
                 Assert.Empty(Directory.GetFiles(s.Dms("Archief")))
                 Dim clear = Sub() Array.ForEach(Directory.GetFiles(s.Dms()), AddressOf File.Delete)
                 clear()
                 Session.SetSetting("Key", "wrong-key")
                 Try
                     td = New toDMS With {.indexMode = 1, .saveTo = RulesSession.FolderId(1)}
                     s.Run(td.getThread1email2(mail.Subject, mail, 4, tk))
                 Finally
                     Session.SetSetting("Key", "demo-key-123")
                     clear()
                 End Try
                 s.WaitFor(Function() status.errors.Count > errors)
                 Assert.Contains("No. 04 Files couldn't be saved in the selected directory", status.errors(errors))
                 Assert.Same(s.Inbox, mail.Parent)
                 td = New toDMS With {.indexMode = 1, .saveTo = RulesSession.FolderId(1)}
                 s.Run(td.getThread1email2(mail.Subject, mail, 4, tk))
                 Assert.True(File.Exists(s.Dms("Algemeen", "Naar archief.msg")))
                 Assert.Same(s.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems), mail.Parent)
             End Sub)
    End Sub
End Class
