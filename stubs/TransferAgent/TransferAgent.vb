' Stand-in for the transfer agent that the add-in runs (settings value OpenIMSExec, "%1" replaced by
' " openimstoolkit 428685 localadvanced <instruction file>"). It reads the instruction file
' (*1_command*localupload*1_sourcedir*\<super group>\clip\<user>\*1_file*...*1_subs*true*1_server*<server>**),
' uploads every file of <temp>\openims<source dir> (subfolders too when 1_subs is true) to
' http://<server>/nkit/upload.php and removes each file the server took.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text

Module TransferAgent
    ' Mono may hang as it exits after web requests (seen in about one run in seventy); Environment.Exit ends at once.
    Sub Main(args As String())
        Environment.Exit(Upload(args))
    End Sub

    Function Upload(args As String()) As Integer
        Dim instruction As New Dictionary(Of String, String)
        Dim parts = File.ReadAllText(Local(args(args.Length - 1))).Trim().Split("*"c)
        For i = 1 To parts.Length - 2 Step 2
            If parts(i) <> "" Then instruction(parts(i)) = parts(i + 1)
        Next
        If instruction("1_command") <> "localupload" Then
            Console.Error.WriteLine("TransferAgent: unknown command " & instruction("1_command"))
            Return 1
        End If
        ' The temp folder as the add-in builds it (toDMS.GetTempDir): the TempDir setting or the user's temp folder, lower case.
        Dim temp As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "TempDir", Nothing)
        If temp Is Nothing OrElse temp = "" Then temp = My.Computer.FileSystem.SpecialDirectories.Temp
        temp = LCase(temp)
        If Not temp.EndsWith("\") Then temp &= "\"
        Dim source = Local(temp & "openims" & instruction("1_sourcedir"))
        Dim names = instruction("1_sourcedir").Split("\"c) ' "", super group, "clip", user, ""
        If Not Directory.Exists(source) Then Return 0
        Dim failed = 0
        Using client As New WebClient
            For Each f In Directory.GetFiles(source, "*", If(instruction("1_subs") = "true", SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                Dim relative = f.Substring(source.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c)
                Dim url = "http://" & instruction("1_server") & "/nkit/upload.php?supergroup=" & Uri.EscapeDataString(names(1)) &
                    "&user=" & Uri.EscapeDataString(names(3)) & "&path=" & Uri.EscapeDataString(relative)
                Dim reply = Encoding.UTF8.GetString(client.UploadData(url, File.ReadAllBytes(f)))
                If reply = "ok" Then
                    File.Delete(f)
                Else
                    Console.Error.WriteLine("TransferAgent: " & relative & ": " & reply)
                    failed += 1
                End If
            Next
        End Using
        Return If(failed = 0, 0, 1)
    End Function

    ' The add-in's paths use backslashes; on this system they become its own separator.
    Function Local(p As String) As String
        Return p.Replace("\"c, Path.DirectorySeparatorChar)
    End Function
End Module
