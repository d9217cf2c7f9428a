' Stand-in for the DMS server the add-in talks to (its gate.php form commands and the transfer agent's
' upload.php). Run: mono DmsServer.exe <port> <data folder> [seed file]. It listens on http://127.0.0.1:<port>/.
' The DMS lives in the data folder: dms.txt holds the records (format at the top of seed.txt), dms\ holds one
' directory per DMS folder (named as the folder) with the documents' newest versions as files and the older ones
' in .versions\, clip\<super group>\<user>\ is each user's clipboard that the transfer agent uploads into.
' An empty data folder is first filled from the seed file (default: seed.txt beside this program).
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text

''' <summary>
''' Main sets dataDir, fills the users, folders, docs, cases and fields collections with Load
''' (seeding and then writing dms.txt with Save when the folder is empty), and then answers requests
''' one at a time in a single loop, so the handlers share that state without locking; an exception
''' in a handler becomes a 500 reply starting with "error:". Handle chooses by path: uploads write
''' the raw body under ClipDir, gate.php bodies are split into a form and passed to Gate, which
''' first matches the session key to a user, and openims.php returns an HTML listing. The on-disk
''' tree follows folder names through FolderDir, so Load has to run before any request can resolve a
''' folder or document. AddRecent calls Save, so each new folder and each filed document rewrites
''' dms.txt in full.
''' </summary>
Module DmsServer
    Class User
        Public Name, SuperGroup, Key, Settings As String
        Public Favorites As New List(Of String), Recent As New List(Of String)
    End Class
    Class Folder
        Public Id, Parent, Name As String, IsReadOnly As Boolean
    End Class
    Class Doc
        Public Id, Folder, Name As String, Versions As Integer
    End Class

    Dim dataDir As String
    Dim users As New List(Of User), folders As New List(Of Folder), docs As New List(Of Doc)
    Dim cases As New List(Of String()), fields As New Dictionary(Of String, String)

    Sub Main(args As String())
        dataDir = Path.GetFullPath(args(1))
        Directory.CreateDirectory(dataDir)
        If Directory.GetFileSystemEntries(dataDir).Length = 0 Then
            Load(If(args.Length > 2, args(2), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.txt")))
            Save()
        Else
            Load(Path.Combine(dataDir, "dms.txt"))
        End If
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("DMS server stand-in on http://127.0.0.1:" & args(0) & "/, data in " & dataDir)
        Do
            Dim ctx = listener.GetContext()
            Dim reply As String
            Try
                reply = Handle(ctx.Request)
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                reply = "error: " & ex.Message
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(reply)
            ctx.Response.ContentType = If(reply.StartsWith("<html>"), "text/html; charset=utf-8", "text/plain; charset=utf-8")
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Function Handle(req As HttpListenerRequest) As String
        Dim body As New MemoryStream
        req.InputStream.CopyTo(body)
        Select Case req.Url.AbsolutePath
            Case "/nkit/upload.php"
                Dim q = req.QueryString
                Console.WriteLine("upload " & q("user") & " " & q("path"))
                Dim u = users.Find(Function(x) x.Name = q("user") AndAlso x.SuperGroup = q("supergroup"))
                If u Is Nothing OrElse q("path") = "" Then Return "error: unknown user or no path"
                Dim target = Path.Combine(ClipDir(u), q("path").Replace("/"c, Path.DirectorySeparatorChar))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllBytes(target, body.ToArray())
                Return "ok"
            Case "/nkit/gate.php"
                Dim form As New Dictionary(Of String, String)
                For Each pair In Encoding.UTF8.GetString(body.ToArray()).Split("&"c)
                    Dim kv = pair.Split(New Char() {"="c}, 2)
                    form(kv(0)) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1)), "")
                Next
                Dim reply = Gate(form, req.Url.Authority)
                Console.WriteLine(P(form, "command") & " -> " & Left(reply.Replace(vbCrLf, " "), 100))
                Return reply
            Case "/openims/openims.php"
                Dim f = FindFolder(req.QueryString("currentfolder"))
                If f Is Nothing Then Return "<html><body>" & String.Join("<br>", folders.ConvertAll(Function(x) Link(x))) & "</body></html>"
                Dim text = "<html><body><h1>" & SecurityElement.Escape(f.Name) & "</h1>"
                For Each k In folders.FindAll(Function(x) x.Parent = f.Id) : text &= Link(k) & "<br>" : Next
                For Each d In docs.FindAll(Function(x) x.Folder = f.Id) : text &= SecurityElement.Escape(d.Name & " (v" & d.Versions & ")") & "<br>" : Next
                Return text & "</body></html>"
        End Select
        Return "error: unknown address " & req.Url.AbsolutePath
    End Function

    Function Link(f As Folder) As String
        Return "<a href=""?mode=dms&amp;currentfolder=" & Uri.EscapeDataString(f.Id) & """>" & SecurityElement.Escape(f.Name) & "</a>"
    End Function

    Function P(form As Dictionary(Of String, String), name As String) As String
        Return If(form.ContainsKey(name), form(name), "")
    End Function

    ' Answers one gate.php command for the user whose session key the form carries.
    Function Gate(form As Dictionary(Of String, String), host As String) As String
        Dim u = users.Find(Function(x) x.Key = P(form, "sessionkey"))
        If u Is Nothing Then Return "error: invalid session key"
        Select Case P(form, "command")
            Case "outlook_get_clientbuttons"
                Return u.Settings
            Case "outlook_get_metadata_fields"
                Return P(fields, "metadata")
            Case "outlook_get_sent_item_metadata_fields"
                Return P(fields, "sentitem")
            Case "outlook_place_using_metadata_fields"
                Return P(fields, "placeby")
            Case "outlook_get_category_list"
                Return P(fields, "categories")
            Case "outlook_checkrights_folder"
                Dim f = FindFolder(P(form, "folder"))
                Return If(f IsNot Nothing AndAlso Not f.IsReadOnly, "allow", "deny")
            Case "outlook_addfolder"
                Return AddFolder(u, FindFolder(P(form, "folder")), P(form, "shorttitle").Trim().Replace("|"c, "_"c))
            Case "outlook_get_user_favorites"
                Return NameIdList(u.Favorites)
            Case "outlook_get_cases_by_email"
                Return NameIdList(CasesOf(P(form, "emailaddress")))
            Case "outlook_get_cases_by_email_complete"
                Dim xml = ""
                For Each id In CasesOf(P(form, "emailaddress"))
                    Dim f = FindFolder(id)
                    xml &= "<case id=""" & X(f.Id) & """ name=""" & X(f.Name) & """><folders>" & FolderXml(f, Function(k) True, "") & "</folders></case>"
                Next
                Return If(xml = "", "", "<cases>" & xml & "</cases>")
            Case "outlook_get_casetree", "outlook_get_casetree_singlelevel", "outlook_get_partialcasetree"
                Return CaseTree(P(form, "command"), FindFolder(P(form, "case")), P(form, "casename"), FindFolder(P(form, "rootfolder")))
            Case "outlook_get_case_url"
                Dim f = FindFolder(P(form, "casefolder"))
                Return If(f Is Nothing, "nolink", "http://" & host & "/openims/openims.php?mode=dms&currentfolder=" & Uri.EscapeDataString(f.Id))
            Case "outlook_process_clipboard"
                Return ProcessClipboard(u)
            Case "outlook_get_recent_folders"
                Return "<folders>" & String.Join("", u.Recent.ConvertAll(Function(id) FolderTag(FindFolder(id)))) & "</folders>"
            Case "outlook_get_folder_documents"
                Dim f = FindFolder(P(form, "folder"))
                Dim list = docs.FindAll(Function(d) f IsNot Nothing AndAlso d.Folder = f.Id)
                Return "<documents>" & String.Join("", list.ConvertAll(Function(d) "<document id=""" & X(d.Id) & """ name=""" & X(d.Name) & """ version=""" & d.Versions & """/>")) & "</documents>"
            Case "outlook_get_document"
                Dim d = docs.Find(Function(x) x.Id = P(form, "document"))
                Return If(d Is Nothing, "", Convert.ToBase64String(File.ReadAllBytes(DocFile(d))))
            Case "outlook_get_intelligent_locations"
                Dim xml = ""
                For Each d In docs.FindAll(Function(x) String.Equals(x.Name, P(form, "filename"), StringComparison.OrdinalIgnoreCase))
                    xml &= "<file id=""" & X(d.Id) & """ name=""" & X(d.Name) & """ folder=""" & X(FindFolder(d.Folder).Name) & """/>"
                Next
                Dim ids = CasesOf(P(form, "emailaddress"))
                ids.AddRange(u.Recent.FindAll(Function(id) Not ids.Contains(id)))
                Return "<locations>" & xml & String.Join("", ids.ConvertAll(Function(id) FolderTag(FindFolder(id)))) & "</locations>"
        End Select
        Return "error: unknown command " & P(form, "command")
    End Function

    ' The tree below the root folder (the case itself when no root is given): whole, the case with its direct
    ' children only (children with children of their own get the id plus "root", which the pane loads on
    ' hovering), or partial (only the path from the root to the case is opened; a closed folder with children
    ' gets a "Doubleclick for more folders" child carrying its id).
    Function CaseTree(command As String, c As Folder, casename As String, root As Folder) As String
        If c Is Nothing Then c = folders.Find(Function(f) f.Name = casename)
        If root Is Nothing Then root = c
        If root Is Nothing Then Return ""
        If c Is Nothing Then c = root
        Dim xml As String
        If command = "outlook_get_casetree_singlelevel" Then
            xml = FolderXml(c, Function(f) f Is c, "root")
        ElseIf command = "outlook_get_partialcasetree" Then
            Dim path As New List(Of Folder)({root})
            Dim ancestor = c
            While ancestor IsNot Nothing
                path.Add(ancestor)
                ancestor = FindFolder(ancestor.Parent)
            End While
            xml = FolderXml(root, Function(f) path.Contains(f), "more")
        Else
            xml = FolderXml(root, Function(f) True, "")
        End If
        Return "<folders>" & xml & "</folders>"
    End Function

    Function FolderXml(f As Folder, open As Predicate(Of Folder), lazy As String) As String
        Dim kids = folders.FindAll(Function(k) k.Parent = f.Id)
        Dim id = f.Id, inner = ""
        If open(f) Then
            For Each k In kids : inner &= FolderXml(k, open, lazy) : Next
        ElseIf kids.Count > 0 AndAlso lazy = "root" Then
            id &= "root"
        ElseIf kids.Count > 0 AndAlso lazy = "more" Then
            inner = "<folder id=""" & X(f.Id) & """ name=""Doubleclick for more folders""/>"
        End If
        Return "<folder id=""" & X(id) & """ name=""" & X(f.Name) & """>" & inner & "</folder>"
    End Function

    Function FolderTag(f As Folder) As String
        Return If(f Is Nothing, "", "<folder id=""" & X(f.Id) & """ name=""" & X(f.Name) & """/>")
    End Function

    Function X(s As String) As String
        Return SecurityElement.Escape(s)
    End Function

    Function NameIdList(ids As List(Of String)) As String
        Dim list = ids.FindAll(Function(id) FindFolder(id) IsNot Nothing)
        Return String.Join(",", list.ConvertAll(Function(id) FindFolder(id).Name & "," & id))
    End Function

    Function CasesOf(address As String) As List(Of String)
        Dim found = cases.FindAll(Function(c) address <> "" AndAlso String.Equals(c(0), address, StringComparison.OrdinalIgnoreCase))
        Return found.ConvertAll(Function(c) c(1)).FindAll(Function(id) FindFolder(id) IsNot Nothing)
    End Function

    ' A folder by id; an id with "root" after its 34 characters (a lazily loaded pane node) stands for the folder itself.
    Function FindFolder(id As String) As Folder
        If id IsNot Nothing AndAlso id.Length = 38 AndAlso id.EndsWith("root") Then id = id.Substring(0, 34)
        Return folders.Find(Function(f) f.Id = id)
    End Function

    Function AddFolder(u As User, parent As Folder, name As String) As String
        If parent Is Nothing OrElse parent.IsReadOnly Then Return "error: no rights in this folder"
        If name = "" OrElse folders.Exists(Function(k) k.Parent = parent.Id AndAlso k.Name = name) Then Return "error: a folder with this name exists"
        Dim n = folders.Count
        Dim id As String
        Do
            n += 1
            id = "(" & u.SuperGroup & ")f" & n.ToString().PadLeft(31 - u.SuperGroup.Length, "0"c)
        Loop While FindFolder(id) IsNot Nothing
        Dim f As New Folder With {.Id = id, .Parent = parent.Id, .Name = name}
        folders.Add(f)
        Directory.CreateDirectory(FolderDir(f))
        AddRecent(u, id)
        Return "ok:" & id
    End Function

    Sub AddRecent(u As User, id As String)
        u.Recent.Remove(id)
        u.Recent.Insert(0, id)
        If u.Recent.Count > 10 Then u.Recent.RemoveAt(10)
        Save()
    End Sub

    ' Files every staged file of the user's clipboard that has a .manifest (same name up to the first dot):
    ' TARGETDIR = a folder id: a new document there; TARGET with TARGETTYPE folder: the same; TARGETTYPE file:
    ' a new version of document TARGET; else a folder named by the first "placeby" field the manifest carries.
    ' Without a target the file stays in the clipboard. Reply: "ok", or the skipped files (a line each) and " ok".
    Function ProcessClipboard(u As User) As String
        Dim skipped = ""
        For Each staged In Directory.GetFiles(ClipDir(u), "*", SearchOption.AllDirectories)
            Dim name = Path.GetFileName(staged)
            Dim manifest = Path.Combine(Path.GetDirectoryName(staged), name.Split("."c)(0) & ".manifest")
            If name.EndsWith(".manifest") OrElse Not File.Exists(manifest) Then Continue For
            Dim m As New Dictionary(Of String, String)
            Dim lines = File.ReadAllText(manifest).Replace(vbCr, "").Split(ChrW(10))
            For i = 0 To lines.Length - 2 Step 2
                If Not m.ContainsKey(lines(i)) Then m(lines(i)) = lines(i + 1)
            Next
            Dim docName = (P(m, "NAME") & If(P(m, "TYPE") = "", "", "." & P(m, "TYPE"))).Replace("|"c, "_"c)
            If P(m, "NAME") = "" Then docName = name
            Dim target = If(P(m, "TARGETDIR") <> "", P(m, "TARGETDIR"), P(m, "TARGET"))
            Dim dest As Folder = Nothing, doc As Doc = Nothing
            If target = "" Then
                Dim byField = Array.Find(P(fields, "placeby").Split(","c), Function(k) k <> "" AndAlso P(m, k) <> "")
                If byField Is Nothing Then Continue For
                target = P(m, byField)
                dest = If(FindFolder(target), folders.Find(Function(f) String.Equals(f.Name, target, StringComparison.OrdinalIgnoreCase)))
            ElseIf P(m, "TARGETDIR") = "" AndAlso P(m, "TARGETTYPE") = "file" Then
                doc = docs.Find(Function(d) d.Id = target)
                If doc IsNot Nothing Then dest = FindFolder(doc.Folder)
            Else
                dest = FindFolder(target)
            End If
            Dim problem = ""
            If dest Is Nothing Then
                problem = "unknown target " & target
            ElseIf dest.IsReadOnly Then
                problem = "no rights in " & dest.Name
            ElseIf doc Is Nothing AndAlso docs.Exists(Function(d) d.Folder = dest.Id AndAlso d.Name = docName) Then
                problem = "exists in " & dest.Name
            End If
            If problem <> "" Then
                skipped &= docName & ": " & problem & vbCrLf
                Continue For
            End If
            If doc Is Nothing Then
                Dim n = docs.Count
                Do
                    n += 1
                Loop While docs.Exists(Function(d) d.Id = "doc" & n.ToString("0000"))
                doc = New Doc With {.Id = "doc" & n.ToString("0000"), .Folder = dest.Id, .Name = docName}
                docs.Add(doc)
            Else
                Dim old = Path.Combine(FolderDir(dest), ".versions", Safe(doc.Name) & ".v" & doc.Versions)
                Directory.CreateDirectory(Path.GetDirectoryName(old))
                File.Copy(DocFile(doc), old, True)
            End If
            doc.Versions += 1
            File.Copy(staged, DocFile(doc), True)
            File.Delete(staged)
            File.Delete(manifest)
            Console.WriteLine("filed " & name & " as " & DocFile(doc) & " (" & doc.Id & " version " & doc.Versions & ")")
            AddRecent(u, dest.Id)
        Next
        Return If(skipped = "", "ok", skipped & " ok")
    End Function

    Function ClipDir(u As User) As String
        Dim d = Path.Combine(dataDir, "clip", u.SuperGroup, u.Name)
        Directory.CreateDirectory(d)
        Return d
    End Function

    Function FolderDir(f As Folder) As String
        Return Path.Combine(If(f.Parent = "", Path.Combine(dataDir, "dms"), FolderDir(FindFolder(f.Parent))), Safe(f.Name))
    End Function

    Function DocFile(d As Doc) As String
        Return Path.Combine(FolderDir(FindFolder(d.Folder)), Safe(d.Name))
    End Function

    Function Safe(name As String) As String
        For Each c In Path.GetInvalidFileNameChars() : name = name.Replace(c, "_"c) : Next
        Return name.Replace("\"c, "_"c)
    End Function

    Sub Load(source As String)
        For Each line In File.ReadAllLines(source)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim r = line.Split(New Char() {"|"c}, 5)
            Select Case r(0)
                Case "user" : users.Add(New User With {.Name = r(1), .SuperGroup = r(2), .Key = r(3)})
                Case "settings" : users.Find(Function(u) u.Name = r(1)).Settings = line.Substring(r(0).Length + r(1).Length + 2)
                Case "folder" : folders.Add(New Folder With {.Id = r(1), .Parent = r(2), .Name = r(3), .IsReadOnly = r.Length > 4 AndAlso r(4) = "readonly"})
                Case "document" : docs.Add(New Doc With {.Id = r(1), .Folder = r(2), .Name = r(3), .Versions = CInt(r(4))})
                Case "favorite" : users.Find(Function(u) u.Name = r(1)).Favorites.Add(r(2))
                Case "recent" : users.Find(Function(u) u.Name = r(1)).Recent.Add(r(2))
                Case "case" : cases.Add({r(1), r(2)})
                Case "fields" : fields(r(1)) = r(2)
                Case "content"
                    Dim d = DocFile(docs.Find(Function(x) x.Id = r(1)))
                    Directory.CreateDirectory(Path.GetDirectoryName(d))
                    File.WriteAllText(d, line.Substring(r(0).Length + r(1).Length + 2))
            End Select
        Next
        For Each f In folders : Directory.CreateDirectory(FolderDir(f)) : Next
    End Sub

    Sub Save()
        Dim t As New StringBuilder("# DMS server stand-in data (format: see seed.txt); rewritten on every change" & vbLf)
        For Each u In users
            t.Append("user|" & u.Name & "|" & u.SuperGroup & "|" & u.Key & vbLf & "settings|" & u.Name & "|" & u.Settings & vbLf)
            For Each id In u.Favorites : t.Append("favorite|" & u.Name & "|" & id & vbLf) : Next
            For Each id In u.Recent : t.Append("recent|" & u.Name & "|" & id & vbLf) : Next
        Next
        For Each f In folders : t.Append("folder|" & f.Id & "|" & f.Parent & "|" & f.Name & If(f.IsReadOnly, "|readonly", "") & vbLf) : Next
        For Each d In docs : t.Append("document|" & d.Id & "|" & d.Folder & "|" & d.Name & "|" & d.Versions & vbLf) : Next
        For Each c In cases : t.Append("case|" & c(0) & "|" & c(1) & vbLf) : Next
        For Each k In fields.Keys : t.Append("fields|" & k & "|" & fields(k) & vbLf) : Next
        File.WriteAllText(Path.Combine(dataDir, "dms.txt"), t.ToString())
    End Sub
End Module
