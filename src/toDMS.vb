#Region "Namespaces"
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Redemption
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
#End Region
Class toDMS ' Uploader
    ''' <summary>
    ''' Win32 call that converts a long path to its short form. In a Declare statement a ByVal
    ''' String is passed as a writable buffer, so the API fills the caller's preallocated string in
    ''' place and returns the number of characters written. GetTempDir relies on this.
    ''' </summary>
    Declare Auto Function GetShortPathName Lib "kernel32.dll" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer
#Region " 1. Declarations "
    ' Session variables
    Public strKey As String
    ''' <summary>
    ''' These fields and strKey above are copied from the toolkit by GetSettings at the start of
    ''' each worker. strSuperGroup and strUserName are folder names in the clip path and in the
    ''' sourcedir sent to the agent. strKey is the session key posted to the server.
    ''' </summary>
    Public strUserName As String
    Public strSuperGroup As String
    ''' <summary>
    ''' Server host. processServerSide joins it with addin.protocoltouse and the gate path, and
    ''' CallTransferAgent passes it to the agent as 1_server.
    ''' </summary>
    Public strServer As String
    ''' <summary>
    ''' Command-line template. CallTransferAgent replaces its "%1" placeholder with the agent
    ''' arguments and runs the result through Shell.
    ''' </summary>
    Public strOpenIMSExec As String
    ''' <summary>
    ''' Status window for progress and error text. Workers report through changeStatus and
    ''' allowClosingForm, and otherwise only through message boxes.
    ''' </summary>
    Public form As OpenIMSOutlookTransferClient
    ''' <summary>
    ''' The Outlook items that the multi-item workers loop over. It is set by the getThread
    ''' overloads that take a Selection.
    ''' </summary>
    Public selection As Microsoft.Office.Interop.Outlook.Selection
    Public checkedlist2 As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection()
    ''' <summary>
    ''' Entries are matched by Key against KeyToFind. In UploadSelectedMailsTo a non-empty list
    ''' limits and renames the uploaded attachments. Both attachment manifest writers read
    ''' CustomFieldNames and CustomFieldValues from the matched entry.
    ''' </summary>
    Public checkedlist As List(Of ThisAttachment) = New List(Of ThisAttachment)
    Public KeyToFind As String
    ''' <summary>
    ''' Subject that UploadEmail searches for in the Outbox when emailmessage is Nothing. It is also
    ''' used to select the drafts that UploadEmail deletes afterwards.
    ''' </summary>
    Public emailtitle As String
    ''' <summary>
    ''' When set, UploadEmail uploads this message directly instead of searching the Outbox.
    ''' </summary>
    Public emailmessage As Outlook.MailItem
    ''' <summary>
    ''' Supplies the settings, the form, the ML text selection and runNextThread. It is assigned by
    ''' every getThread overload before a thread is created.
    ''' </summary>
    Public toolkit As OpenIMSToolkit
    ''' <summary>
    ''' Source of the add-in options read here: ServerSettings, forceHTMLBody, retainSetCategory,
    ''' ignoreImageAttachments, ignoreStripAttachments, AddCodeToSubject, sleepaftercopy and
    ''' protocoltouse.
    ''' </summary>
    Public addin As ThisAddIn = Globals.ThisAddIn
    ''' <summary>
    ''' Folder scanned by AutoFolderToDMS. No getThread overload assigns it, so it must be set on
    ''' the instance before that thread runs.
    ''' </summary>
    Public folder As Outlook.MAPIFolder
    Private df As DestinationFolder
    ''' <summary>
    ''' Destination written into manifests as TARGETDIR or TARGET. An empty string produces an empty
    ''' value line.
    ''' </summary>
    Public saveTo As String = ""
    ''' <summary>
    ''' Chooses what UploadEmail and UploadSelectedMailsTo export. 0 exports the message. 1 exports
    ''' the message and then deletes the original. 2 exports the attachments only. 3 exports the
    ''' attachments plus the message, stripped of attachments unless ignoreStripAttachments is set.
    ''' 4 exports the message without attachments. Nothing in this class assigns it.
    ''' </summary>
    Public indexMode As Integer
    ''' <summary>
    ''' When this is non-empty, UploadSelectedMailsTo uploads only attachments whose final name
    ''' equals it exactly. An empty string places no limit.
    ''' </summary>
    Public dragdropItemName As String = ""
    ''' <summary>
    ''' Each method writes Start and Stop lines through WriteToLogExtra. Errors and key file names
    ''' go through WriteToLog.
    ''' </summary>
    Private Log As AddinLog = New AddinLog
    ''' <summary>
    ''' Each entry becomes an extra key line and value line at the end of writemanifest and of the
    ''' Redemption-based attachment manifest. Nothing writes none. The order follows Hashtable
    ''' enumeration, not insertion order.
    ''' </summary>
    Public metadatafields As Hashtable
    ''' <summary>
    ''' Single attachment exported by UploadThisAttachment. It is set by the getThread overload that
    ''' takes an Attachment.
    ''' </summary>
    Public attachment As Outlook.Attachment
    ''' <summary>
    ''' Single message exported by UploadThisEmail. It is set by the getThread overload that takes a
    ''' MailItem.
    ''' </summary>
    Public email As Outlook.MailItem
    ''' <summary>
    ''' 1 means saveTo names a folder and 2 means it names a file. These map to TARGETTYPE "folder"
    ''' and "file". Any other value makes the single-item uploads write no targeted manifest.
    ''' </summary>
    Public savetoDestinationType As Short
    ''' <summary>
    ''' Set by UploadSelectedMailsTo just before it deletes the temporary copy. While it is True,
    ''' the final discard and release of the shared safe item is skipped. Nothing in this class
    ''' resets it to False, so it carries over to later runs on the same instance.
    ''' </summary>
    Public maildeleted As Boolean = False
#End Region
#Region "2. Initialization"
    ''' <summary>
    ''' Prepares UploadEmail for a message found by subject. Only method 4 creates a thread; any
    ''' other value returns Nothing. The thread is not started here. emailmessage is not cleared, so
    ''' a message stored by an earlier getThread1email2 call on this instance would still be used.
    ''' </summary>
    Public Function getThread1email(ByVal emailtitle As String, ByVal method As Integer, ByRef tk As OpenIMSToolkit) As Thread
        toolkit = tk
        form = toolkit.getForm()
        Me.emailtitle = emailtitle
        Dim tempThread As Thread = Nothing
        If (method = 4) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadEmail))
            Catch ex As Exception

            End Try
        End If
        Return tempThread
    End Function
    ''' <summary>
    ''' Same as getThread1email, but also stores the message itself. UploadEmail then skips the
    ''' Outbox search and reads the subject for the draft cleanup from this message.
    ''' </summary>
    Public Function getThread1email2(ByVal emailtitle As String, emailmessage As Outlook.MailItem, ByVal method As Integer, ByRef tk As OpenIMSToolkit) As Thread
        toolkit = tk
        form = toolkit.getForm()
        Me.emailtitle = emailtitle
        Me.emailmessage = emailmessage
        Dim tempThread As Thread = Nothing
        If (method = 4) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadEmail))
            Catch ex As Exception

            End Try
        End If
        Return tempThread
    End Function

    ''' <summary>
    ''' Maps method codes to workers: 1 to UploadAttachmentsSelectedMails, 2 to UploadSelectedMails,
    ''' 3 to AutoFolderToDMS, and 4 to UploadSelectedMailsTo. Any other code returns Nothing.
    ''' checkedlist keeps whatever it held before, which starts as an empty list.
    ''' </summary>
    Public Function getThread(ByVal inpt As Outlook.Selection, ByVal method As Integer, ByRef tk As OpenIMSToolkit) As Thread
        toolkit = tk
        form = toolkit.getForm()
        selection = inpt
        Dim tempThread As Thread = Nothing
        If (method = 1) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadAttachmentsSelectedMails))
            Catch ex As Exception
            End Try
        ElseIf (method = 2) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadSelectedMails))
            Catch ex As Exception
            End Try

        ElseIf (method = 3) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf AutoFolderToDMS))
            Catch ex As Exception

            End Try
        ElseIf (method = 4) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadSelectedMailsTo))
            Catch ex As Exception
            End Try
        End If
        Return tempThread
    End Function
    ''' <summary>
    ''' Same dispatch as the overload above. It also replaces checkedlist, which
    ''' UploadSelectedMailsTo uses to filter and rename attachments and which the manifest writers
    ''' use for custom fields.
    ''' </summary>
    Public Function getThread(ByVal inpt As Outlook.Selection, ByVal method As Integer, ByRef tk As OpenIMSToolkit, ByVal chkdlst As List(Of ThisAttachment)) As Thread
        toolkit = tk
        form = toolkit.getForm()
        selection = inpt
        checkedlist = chkdlst

        Dim tempThread As Thread = Nothing
        If (method = 1) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadAttachmentsSelectedMails))
            Catch ex As Exception
            End Try
        ElseIf (method = 2) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadSelectedMails))
            Catch ex As Exception
            End Try

        ElseIf (method = 3) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf AutoFolderToDMS))
            Catch ex As Exception

            End Try
        ElseIf (method = 4) Then
            Try
                tempThread = New Thread(New ThreadStart(AddressOf UploadSelectedMailsTo))
            Catch ex As Exception
            End Try
        End If
        Return tempThread
    End Function

    ''' <summary>
    ''' Prepares UploadThisAttachment. A non-empty tofolder wins and sets type 1. Otherwise a
    ''' non-empty tofile sets type 2. If both are empty, saveTo and savetoDestinationType keep their
    ''' earlier values, which start as "" and 0.
    ''' </summary>
    Public Function getThread(ByVal att As Outlook.Attachment, ByVal tofolder As String, ByVal tofile As String, ByRef tk As OpenIMSToolkit) As Thread
        toolkit = tk
        form = toolkit.getForm()
        Dim tempThread As Thread = Nothing
        attachment = att
        ' In Visual Basic string comparison, Nothing equals "", so both halves reject the same
        ' inputs. A Nothing or empty argument falls through to the next case.
        If tofolder <> "" And tofolder <> Nothing Then
            savetoDestinationType = 1
            saveTo = tofolder
        ElseIf tofile <> "" And tofile <> Nothing Then
            savetoDestinationType = 2
            saveTo = tofile
        End If
        Try
            tempThread = New Thread(New ThreadStart(AddressOf UploadThisAttachment))
        Catch ex As Exception
        End Try
        Return tempThread
    End Function

    ''' <summary>
    ''' Prepares UploadThisEmail. It follows the same folder-over-file rule as the attachment
    ''' overload and stores the message in the email field.
    ''' </summary>
    Public Function getThread(ByVal email As Outlook.MailItem, ByVal tofolder As String, ByVal tofile As String, ByRef tk As OpenIMSToolkit) As Thread
        toolkit = tk
        form = toolkit.getForm()
        Dim tempThread As Thread = Nothing
        Me.email = email
        If tofolder <> "" And tofolder <> Nothing Then
            savetoDestinationType = 1
            saveTo = tofolder
        ElseIf tofile <> "" And tofile <> Nothing Then
            savetoDestinationType = 2
            saveTo = tofile
        End If
        Try
            tempThread = New Thread(New ThreadStart(AddressOf UploadThisEmail))
        Catch ex As Exception
        End Try
        Return tempThread
    End Function

#End Region
#Region "3. Upload methods"
#Region "3.1 Upload Mails (and/or attachments)"

    ''' <summary>
    ''' Saves every selected IPM.Note as a .msg file with a manifest that has no target directory,
    ''' marks each source item, and then runs the transfer agent once for the whole batch. Unlike
    ''' the other workers it does not call processServerSide.
    ''' </summary>
    Public Sub UploadSelectedMails()
        Log.WriteToLogExtra("toDMS: Start UploadSelectedMails")
        Dim objSelection As Outlook.Selection
        Dim objItem As Object
        Dim ok As Boolean
        Dim l As String
        Dim objSafeItem As Redemption.SafeMailItem = Nothing
        Dim strFullName3 As String
        Dim intLoopIndex As Integer
        Dim strMessage As String
        Dim strSenderName As String
        Dim color As Integer
        Dim postcolor As Integer
        Dim category As String
        Dim strVarPart As String
        Dim inputOutlook As Outlook.Application
        Dim x As Integer
        Dim fCount As Integer
        Try
            Try
                ' Exit Sub returns here before the selection is touched and before runNextThread
                ' is reached.
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 01 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                Exit Sub
            End Try

            objSelection = selection
            fCount = objSelection.Count

            ' With an empty selection the status window is closed and only runNextThread runs
            ' after this block.
            If (fCount = 0) Then
                MsgBox(toolkit.ML("Geen items geselecteerd", "No items selected"), vbOKOnly, toolkit.ML("Geen selectie", "No selection"))
                ok = False
                form.Close()
            Else
                inputOutlook = CreateObject("Outlook.Application")
                ok = True
            End If

            If (ok) Then

                l = GetTempDir()
                If (DirExists(l) = False) Then
                    MkDir(l)
                End If
                l = l & "openims\"
                If (DirExists(l) = False) Then
                    MkDir(l)
                End If
                l = l & Me.strSuperGroup
                If (DirExists(l) = False) Then
                    MkDir(l)
                End If
                l = l & "\clip\"
                If (DirExists(l) = False) Then
                    MkDir(l)
                End If
                l = l & strUserName & "\"
                If (DirExists(l) = False) Then
                    MkDir(l)
                End If

                x = objSelection.Count
                ' x starts at the total selection count, including items that are not notes, and
                ' is shown before any work starts.
                If (x = 1) Then form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van " & x & " e-mail...", "Proccessing " & x & " e-mail..."), "OpenIMS Outlook Integration", ToolTipIcon.Info) Else form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van " & x & " e-mails...", "Proccessing " & x & " e-mails..."), "OpenIMS Outlook Integration", ToolTipIcon.Info)


                Try
                    For Each objItem In objSelection

                        ' Only plain notes are exported. Other message classes are skipped and do
                        ' not decrement x.
                        If (objItem.MessageClass = "IPM.Note") Then

                            ' With 3 notes the statuses read "3 files to go", "2 files to go" and
                            ' then "1 file to go". The singular is chosen from x before it is
                            ' decremented.
                            If (x = 1) Then
                                strMessage = toolkit.ML(" bestand", " file")
                            Else
                                strMessage = toolkit.ML(" bestanden", " files")
                            End If

                            form.changeStatus(x & strMessage & toolkit.ML(" te gaan.", " to go."), False)
                            x -= 1

                            strSenderName = objItem.Subject
                            ' A fresh GUID gives the .msg file and its .manifest the same unique
                            ' base name. Repeated runs therefore never collide in the shared clip
                            ' folder.
                            strVarPart = StGuidGen()

                            l = GetTempDir()
                            If (DirExists(l) = False) Then
                                MkDir(l)
                            End If
                            l = l & "openims\"
                            If (DirExists(l) = False) Then
                                MkDir(l)
                            End If
                            l = l & Me.strSuperGroup
                            If (DirExists(l) = False) Then
                                MkDir(l)
                            End If
                            l = l & "\clip\"
                            If (DirExists(l) = False) Then
                                MkDir(l)
                            End If
                            l = l & strUserName & "\"

                            strFullName3 = l & strVarPart

                            ' A new Redemption wrapper is created for each item. The original item
                            ' object is attached to it further down.
                            objSafeItem = CreateObject("Redemption.SafeMailItem")
                            Try

                                ' Reads one character after the 13-character key "msgflagcolor:".
                                ' For settings containing "msgflagcolor:3", Mid returns "3" and
                                ' CInt gives 3. A missing key or a non-digit makes CInt throw, and
                                ' the Catch below skips the marking.
                                color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "msgflagcolor:") + 13, 1))
                                postcolor = calculatePost2003Color(color)
                                category = calculateCategory(postcolor)

                                ' calculateCategory returns "" when no Outlook category has the
                                ' mapped color; the item then gets the raw value as its FlagIcon.
                                ' If a category matches and retainSetCategory is False, the item's
                                ' categories are replaced by it. If retainSetCategory is True,
                                ' only Save runs.
                                If category = "" Then

                                    objItem.FlagIcon = color
                                ElseIf addin.retainSetCategory = False Then
                                    objItem.Categories = category
                                End If
                                objItem.Save()
                            Catch ex As Exception
                                Log.WriteToLog(ex)
                            End Try

                            If (addin.forceHTMLBody = True) Then
                                objSafeItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                            End If
                            objSafeItem.Item = objItem

                            ' Redemption writes the message as a .msg file. Missing.Value fills
                            ' the optional save-type argument.
                            objSafeItem.SaveAs(strFullName3 & ".msg", Missing.Value)

                            ' No target directory is passed, so TARGETDIR is written as an empty
                            ' line.
                            writemanifest(strFullName3, objSafeItem, "msg")
                        End If

                    Next
                    intLoopIndex = objSelection.Count
                    ' One agent run handles every file written in the loop, because the agent is
                    ' given the whole clip folder.
                    CallTransferAgent()

                Catch ex As Exception
                    Log.WriteToLog(ex)
                    form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 02 " & ex.Message, True)
                End Try
            End If
            objSelection = Nothing
            toolkit.runNextThread()
        Catch ex As Exception
            objSelection = Nothing
            ok = Nothing
            objSafeItem = Nothing
            l = Nothing
            x = Nothing
            fCount = Nothing
            strFullName3 = Nothing
            strMessage = Nothing
            objItem = Nothing
            strVarPart = Nothing
            strSenderName = Nothing
            color = Nothing
            postcolor = Nothing
            category = Nothing
            intLoopIndex = Nothing
            inputOutlook = Nothing
        End Try
        ' Forces a collection and waits for finalizers. The runtime wrappers of Outlook and
        ' Redemption objects dropped above are then released now instead of at an arbitrary later
        ' time.
        GC.Collect()

        GC.WaitForPendingFinalizers()
        Log.WriteToLogExtra("toDMS: Stop UploadSelectedMails")
    End Sub

    ''' <summary>
    ''' Exports one message chosen by emailmessage or by subject, in the parts that indexMode
    ''' selects. It then deletes every draft with the same subject. In mode 3 the attachments and
    ''' the message are sent in two separate agent and server rounds.
    ''' </summary>
    Public Sub UploadEmail()
        Log.WriteToLogExtra("toDMS: Start UploadEmail")
        Dim objSafeItem As Redemption.SafeMailItem = Nothing
        Dim dtupdate, l As String
        Dim fCount As Integer
        Dim strMessage As String
        Dim objMailItem As Outlook.MailItem
        Dim strVarPart As String
        Dim x As Integer
        Dim originalMailsubject As String
        Dim mailFolder As Redemption.RDOFolder
        Try
            Try
                ' If settings fail, Exit Sub returns before the draft cleanup and before
                ' runNextThread.
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 03 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                Exit Sub
            End Try

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")
            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & Me.strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If



            fCount = 1
            form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van " & fCount & " e-mail...", "Proccessing " & fCount & " e-mail..."), "OpenIMS Outlook Integration", ToolTipIcon.Info)

            Try

                Dim sentMails = From o In addin.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items Where o.subject = emailtitle

                Dim sortedmails = From p In sentMails Order By p.SentOn Descending Select p


                objMailItem = Nothing
                ' A message passed in by the caller takes priority. The Outbox is searched only
                ' when none was given.
                objMailItem = emailmessage
                If (objMailItem Is Nothing) Then
                    Dim inOutbox As Outlook.MAPIFolder
                    inOutbox = addin.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderOutbox)
                    Dim mailCount As Integer
                    mailCount = inOutbox.Items.Count
                    ' Outbox items are 1-based. Among items whose subject equals emailtitle, the
                    ' one with the latest SentOn wins. For two matches sent at 10:00 and 10:05,
                    ' the 10:05 item is kept. Items that throw when read are skipped.
                    For x = 1 To mailCount
                        Try
                            If inOutbox.Items.Item(x).subject = emailtitle Then
                                If (objMailItem Is Nothing) Then
                                    objMailItem = inOutbox.Items.Item(x)
                                ElseIf objMailItem.SentOn < inOutbox.Items.Item(x).SentOn Then
                                    objMailItem = inOutbox.Items.Item(x)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If
                If (fCount = 1) Then strMessage = toolkit.ML(" bestand", " file") Else strMessage = toolkit.ML(" bestanden", " files")
                form.changeStatus(fCount & strMessage & toolkit.ML(" te gaan.", " to go."), False)
                fCount = fCount - 1

                Log.WriteToLog("Uploading attachments mode:" & Me.indexMode)
                ' Modes 2 and 3 export attachments. Mode 3 then continues into the message block
                ' below as well.
                If (Me.indexMode = 2 Or Me.indexMode = 3) Then

                    Dim attachmentfound As Boolean = False
                    objSafeItem = CreateObject("Redemption.SafeMailItem")

                    If (objMailItem.MessageClass = "IPM.Note" Or Left$(objMailItem.MessageClass, 12) = "IPM.Document") Then
                        attachmentfound = False
                        objSafeItem.Item = objMailItem
                        Dim att As Redemption.Attachment
                        Dim attcount As Integer = 0
                        ' Only attachments with a Position of zero or more are saved.
                        For Each att In objSafeItem.Attachments

                            If att.Position >= 0 Then
                                strVarPart = StGuidGen()
                                Dim etxlen As Long
                                Dim strExt As String
                                Dim strFileName As String = att.FileName
                                ' The extension is the text after the last dot: "a.b.pdf" gives
                                ' "pdf". A name without a dot gives InStrRev 0, so the whole name
                                ' becomes the extension and "readme" is saved as "<guid>.readme".
                                etxlen = InStrRev(strFileName, ".")

                                strExt = Mid(strFileName, etxlen + 1)

                                ' When ignoreImageAttachments is False every attachment passes.
                                ' When it is True, attachments with the extensions gif, jpg, jpeg
                                ' or png are skipped.
                                If addin.ignoreImageAttachments = False Or (strExt <> "gif" And strExt <> "jpg" And strExt <> "jpeg" And strExt <> "png") Then
                                    attachmentfound = True
                                    l = GetTempDir()
                                    If (DirExists(l) = False) Then
                                        MkDir(l)
                                    End If
                                    l = l & "openims\"
                                    If (DirExists(l) = False) Then
                                        MkDir(l)
                                    End If
                                    l = l & Me.strSuperGroup
                                    If (DirExists(l) = False) Then
                                        MkDir(l)
                                    End If
                                    l = l & "\clip\"
                                    If (DirExists(l) = False) Then
                                        MkDir(l)
                                    End If
                                    l = l & strUserName & "\"

                                    Dim strFullNameatmt As String = l & strVarPart

                                    att.SaveAsFile(strFullNameatmt & "." & strExt)
                                    ' The manifest receives the saved attachment's name and the
                                    ' saveTo target.
                                    writemanifestforattachment(strFullNameatmt, objSafeItem, att.FileName, saveTo)
                                    attcount += 1
                                End If
                            End If

                        Next
                        Try
                            ' The source mail is marked only if at least one attachment was
                            ' written. Mode 2 reads the attflagcolor key and mode 3 reads
                            ' ataflagcolor; both keys are 13 characters long, hence the +13.
                            If attachmentfound Then
                                Dim color As Integer
                                If indexMode = 2 Then
                                    color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "attflagcolor:") + 13, 1))
                                ElseIf indexMode = 3 Then
                                    color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "ataflagcolor:") + 13, 1))
                                End If
                                Dim postcolor As Integer = calculatePost2003Color(color)
                                Dim category As String = calculateCategory(postcolor)

                                If category = "" Then

                                    objMailItem.FlagIcon = CType(color, Outlook.OlFlagIcon)
                                ElseIf addin.retainSetCategory = False Then
                                    objMailItem.Categories = category
                                End If

                                objMailItem.Save()
                            End If
                        Catch ex As Exception
                        End Try
                        ' The agent and server calls run only when this branch produced files. A
                        ' mail without qualifying attachments causes no upload in mode 2.
                        If (attcount > 0) Then
                            CallTransferAgent()
                            processServerSide()
                        End If
                    End If
                End If
                ' The message itself is exported in modes 0, 1, 3 and 4.
                If Me.indexMode = 0 Or Me.indexMode = 1 Or Me.indexMode = 3 Or Me.indexMode = 4 Then


                    l = GetTempDir()
                    If (DirExists(l) = False) Then
                        MkDir(l)
                    End If
                    l = l & "openims\"

                    If (DirExists(l) = False) Then
                        MkDir(l)
                    End If
                    l = l & strSuperGroup

                    If (DirExists(l) = False) Then
                        MkDir(l)
                    End If
                    l = l & "\clip\"

                    If (DirExists(l) = False) Then
                        MkDir(l)
                    End If
                    l = l & strUserName & "\"

                    Dim subject As String = objMailItem.Subject
                    strVarPart = StGuidGen()
                    Dim strFullName As String = l & strVarPart
                    objSafeItem = CreateObject("Redemption.SafeMailItem")

                    objSafeItem.Item = objMailItem

                    Try
                        Dim color As Integer
                        ' Mode 0 reads msgflagcolor and mode 3 reads ataflagcolor. Modes 1 and 4
                        ' fall to natflagcolor.
                        If indexMode = 0 Then
                            color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "msgflagcolor:") + 13, 1))
                        ElseIf indexMode = 3 Then
                            color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "ataflagcolor:") + 13, 1))
                        Else
                            color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "natflagcolor:") + 13, 1))
                        End If
                        Dim postcolor As Integer = calculatePost2003Color(color)
                        Dim category As String = calculateCategory(postcolor)

                        If category = "" Then

                            objMailItem.FlagIcon = CType(color, Outlook.OlFlagIcon)
                        ElseIf addin.retainSetCategory = False Then
                            objMailItem.Categories = category
                        End If
                        objMailItem.Save()

                    Catch ex As Exception

                    End Try

                    ' And binds tighter than Or. Attachments are stripped in mode 3 unless
                    ' ignoreStripAttachments is set, and always in mode 4. They are removed from
                    ' the Redemption wrapper before SaveAs, so only the exported file loses them.
                    If indexMode = 3 And addin.ignoreStripAttachments = False Or Me.indexMode = 4 Then
                        Do While objSafeItem.Attachments.Count > 0
                            objSafeItem.Attachments.Remove(1)
                        Loop
                    End If

                    If (addin.forceHTMLBody = True) Then
                        objSafeItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                    End If
                    objSafeItem.SaveAs(strFullName & ".msg", Missing.Value)
                    ' The manifest carries saveTo as TARGETDIR, unlike the batch upload, which
                    ' leaves it empty.
                    writemanifest(strFullName, objSafeItem, "msg", saveTo)

                    CallTransferAgent()
                    processServerSide()
                    ' In mode 1 the original is deleted only after both the agent and the server
                    ' call succeed. If processServerSide throws, control jumps to the Catch and
                    ' the original is kept.
                    If Me.indexMode = 1 Then
                        objMailItem.Delete()
                    End If
                End If

            Catch ex As Exception

                Log.WriteToLog(ex)
                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 04 " & ex.Message & ex.StackTrace, True)
            End Try
            ' Runs before the draft cleanup below, so the next queued thread can start while
            ' drafts are being removed.
            toolkit.runNextThread()
        Catch ex As Exception
            objSafeItem = Nothing
            dtupdate = Nothing
            l = Nothing
            fCount = Nothing
            strMessage = Nothing
            objMailItem = Nothing
            x = Nothing
            originalMailsubject = Nothing
            Log.WriteToLog(ex)
        End Try
        ' The subject is read before the wrapper is released (without a given message, the title
        ' that was searched for). After that, every draft with this subject is deleted through a
        ' Redemption session that reuses Outlook's MAPI session.
        If emailmessage Is Nothing Then
            originalMailsubject = emailtitle
        Else
            originalMailsubject = emailmessage.Subject
            Marshal.ReleaseComObject(emailmessage)
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim rdoSession As Redemption.RDOSession = CreateObject("Redemption.RDOSession")
        rdoSession.MAPIOBJECT = addin.Application.Session.MAPIOBJECT
        mailFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        Log.WriteToLogExtra("toDMS: Start clean copied mails from draft folder")
        For Each mail As Redemption.RDOMail In mailFolder.Items
            If mail.Subject = originalMailsubject Then
                mail.Delete(0)
                Log.WriteToLogExtra("toDMS: Cleaned mail " & mail.Subject & " from draft folder")
            End If
        Next
        Log.WriteToLogExtra("toDMS: Stop clean copied mails from draft folder")
        Log.WriteToLogExtra("toDMS: Stop UploadEmail")

    End Sub

    ''' <summary>
    ''' Counts the attachments on the selected notes and documents first. Then it saves each one
    ''' with a manifest and runs the agent once. This worker does not call processServerSide.
    ''' </summary>
    Public Sub UploadAttachmentsSelectedMails()
        Log.WriteToLogExtra("toDMS: Start UploadAttachmentsSelectedMails")
        Dim objSelection As Outlook.Selection = selection
        Dim attCount As Integer
        Dim objSafeItem As Redemption.SafeMailItem
        Dim strFullNameatmt, l, strVarPart As String
        Dim strMessage As String
        Dim att As Redemption.Attachment

        Try
            Try
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 05 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                ' This is a plain Exception, not a ThreadAbortException. It reaches the last
                ' Catch, which clears the locals and still calls runNextThread.
                Throw (New Exception("Thread aborted"))
            End Try

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")

            If (objSelection.Count = 0) Then
                MsgBox(toolkit.ML("Geen items geselecteerd", "No items selected"), vbOKOnly, toolkit.ML("Geen selectie", "No selection"))
                Throw (New Exception("Thread aborted"))
            End If

            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If

            Dim objMailItem As Object
            attCount = 0
            'safeitem
            objSafeItem = CreateObject("Redemption.SafeMailItem")
            For Each objMailItem In objSelection
                If ((objMailItem.MessageClass = "IPM.Note") Or (Left$(objMailItem.MessageClass, 12) = "IPM.Document")) Then
                    objSafeItem.Item = objMailItem
                    For Each att In objSafeItem.Attachments
                        attCount = attCount + 1
                    Next
                End If

            Next
            ' The counting wrapper is released before the second pass creates its own.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeItem)
            GC.WaitForPendingFinalizers()
            ' With no attachments the worker stops here and lets the next thread run.
            If attCount = 0 Then
                MsgBox(toolkit.ML("Er zijn geen bijlagen gevonden", "There are no attachments found"), vbOKOnly, toolkit.ML("Geen Bijlagen", "No Attachments"))
                toolkit.runNextThread()
                Exit Sub
            End If

            form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van " & attCount & " bijlagen...", "Processing " & attCount & " attachments..."), "OpenIMS Outlook Integration", ToolTipIcon.Info)

            Try
                objSafeItem = CreateObject("Redemption.SafeMailItem")
                For Each objMailItem In objSelection
                    If ((objMailItem.MessageClass = "IPM.Note") Or (Left$(objMailItem.MessageClass, 12) = "IPM.Document")) Then
                        objSafeItem.Item = objMailItem

                        For Each att In objSafeItem.Attachments
                            ' The status counts down from the first-pass total. With 3 counted and
                            ' 1 hidden, the user sees "3 files to go" and "2 files to go", and the
                            ' run ends without reaching 1.
                            If att.Position >= 0 Then

                                If (attCount = 1) Then
                                    strMessage = toolkit.ML(" bestand", " file")
                                Else
                                    strMessage = toolkit.ML(" bestanden", " files")
                                End If
                                form.changeStatus(attCount & strMessage & toolkit.ML(" te gaan.", " to go"), False)

                                strVarPart = StGuidGen()


                                strFullNameatmt = l & strVarPart
                                Dim etxlen As Long
                                Dim strExt As String
                                Dim strFileName As String = att.FileName
                                etxlen = InStrRev(strFileName, ".")

                                strExt = Mid(strFileName, etxlen + 1)

                                att.SaveAsFile(strFullNameatmt & "." & strExt)

                                ' No target is given, so TARGETDIR is empty. The custom-field
                                ' lookup uses whatever KeyToFind last held.
                                writemanifestforattachment(strFullNameatmt, objSafeItem, att.FileName)

                                attCount = attCount - 1
                            End If
                        Next
                    End If
                Next
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeItem)
                GC.WaitForPendingFinalizers()
                ' Beep signals that saving is finished, then a single agent run uploads the
                ' folder.
                Beep()
                CallTransferAgent()
            Catch ex As Exception
                Log.WriteToLog(ex)

                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 06 " & ex.Message, True)

            End Try

            objSelection = Nothing
            toolkit.runNextThread()
        Catch ex As ThreadAbortException

            toolkit.runNextThread()
        Catch ex As Exception
            objSelection = Nothing
            attCount = Nothing
            objSafeItem = Nothing
            strFullNameatmt = Nothing
            l = Nothing
            strMessage = Nothing
            att = Nothing
            toolkit.runNextThread()
        End Try
        Log.WriteToLogExtra("toDMS: Stop UploadAttachmentsSelectedMails")

    End Sub


    ''' <summary>
    ''' Exports the items of the folder field once each. An item is stamped with the folder's
    ''' EntryID, and the user is asked whether to upload it. Notes are saved whole. Document items
    ''' have their attachments saved. The agent and the server are called only if at least one item
    ''' was accepted.
    ''' </summary>
    Public Sub AutoFolderToDMS()

        Log.WriteToLogExtra("toDMS: Start AutoFolderToDMS")
        Dim strVarPart, strFullName As String
        Dim fCount As Integer
        Dim strMessage As String
        Try
            fCount = folder.Items.Count
            Dim objSafeItem1 As Redemption.SafeMailItem
            objSafeItem1 = CreateObject("Redemption.SafeMailItem")

            Try
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 07 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                Exit Sub
            End Try

            ' Incomplete agent settings end the run early after logging, with runNextThread still
            ' called.
            If toolkit.CheckSettings() = False Then
                Log.WriteToLog("Transferagent settings are incomplete.")
                toolkit.runNextThread()
                Exit Sub
            End If

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")

            Dim l As String

            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If

            Try
                Dim objItem As Object
                Dim intMailCount As Integer = 0
                For Each objItem In folder.Items
                    ' Accepts plain notes and any message class that starts with "IPM.Document".
                    If ((objItem.MessageClass = "IPM.Note") Or (objItem.MessageClass = "IPM.Document") Or (Left$(objItem.MessageClass, 12) = "IPM.Document")) Then
                        objSafeItem1.Item = objItem
                        ' FormDescription.Comment acts as a marker. An item whose comment already
                        ' equals this folder's EntryID was handled before and is skipped.
                        ' Otherwise the marker is written and saved before the prompt, so an item
                        ' the user declines is never offered again in this folder.
                        If objSafeItem1.FormDescription.Comment <> folder.EntryID Then

                            objSafeItem1.FormDescription.Comment = folder.EntryID
                            objSafeItem1.Subject = objSafeItem1.Subject
                            objSafeItem1.Save()
                            ' One modal prompt appears per new item. Only Yes answers are counted
                            ' and exported.
                            If MsgBox(objSafeItem1.Subject & vbNewLine & toolkit.ML("Wilt u dit bericht ook opslaan in het DMS?", "Do you want to save this message in the DMS too?"), vbYesNo, toolkit.ML("Berichten opslaan", "Saving messages")) = MsgBoxResult.Yes Then
                                intMailCount = intMailCount + 1
                                If (objItem.MessageClass = "IPM.Note") Then
                                    Dim color As Integer
                                    Dim postcolor As Integer
                                    Dim category As String
                                    Try
                                        ' The key "afflagcolor:" is 12 characters long, so the
                                        ' offset is 12 here rather than 13.
                                        color = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "afflagcolor:") + 12, 1))
                                        postcolor = calculatePost2003Color(color)
                                        category = calculateCategory(postcolor)

                                        If category = "" Then

                                            objItem.FlagIcon = color
                                        ElseIf addin.retainSetCategory = False Then
                                            objItem.Categories = category
                                        End If
                                        objItem.Save()
                                    Catch ex As Exception
                                    End Try

                                    strVarPart = StGuidGen()
                                    strFullName = l & strVarPart

                                    If (addin.forceHTMLBody = True) Then
                                        objSafeItem1.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                                    End If
                                    objSafeItem1.SaveAs(strFullName & ".msg", Missing.Value)
                                    ' The target passed on is the folder's WebViewURL without its
                                    ' first 10 characters. A URL of 15 characters yields its last
                                    ' 5.
                                    writemanifest(strFullName, objSafeItem1, "msg", Mid(folder.WebViewURL, 11))

                                ElseIf (objItem.MessageClass = "IPM.Document" Or Left$(objItem.MessageClass, 12) = "IPM.Document") Then
                                    ' Document items export every attachment as a separate file,
                                    ' without the Position filter used elsewhere.
                                    For Each att As Redemption.Attachment In objSafeItem1.Attachments
                                        strVarPart = StGuidGen()
                                        strFullName = l & strVarPart

                                        Dim etxlen As Long
                                        Dim strExt As String
                                        Dim strFileName As String = att.FileName
                                        etxlen = InStrRev(strFileName, ".")

                                        strExt = Mid(strFileName, etxlen + 1)

                                        att.SaveAsFile(strFullName & "." & strExt)

                                        writemanifestforattachment(strFullName, objSafeItem1, att.FileName, Mid(folder.WebViewURL, 11))
                                    Next
                                End If

                            End If
                        End If


                    End If
                Next
                ' Nothing is uploaded unless the user accepted at least one item.
                If (intMailCount > 0) Then
                    If (intMailCount = 1) Then
                        strMessage = toolkit.ML(" bestand", " file")
                    Else
                        strMessage = toolkit.ML(" bestanden", " files")
                    End If

                    form.changeStatus(intMailCount & strMessage & toolkit.ML(" te gaan.", " to go."), False)
                    CallTransferAgent()
                    processServerSide()
                End If
            Catch ex As Exception
                Log.WriteToLog(ex)
                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 08 " & ex.Message, True)
            End Try
            ' The single wrapper reused for every item in the folder is released here.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeItem1)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            toolkit.runNextThread()
        Catch ex As Exception

            strVarPart = Nothing
            strFullName = Nothing
            fCount = Nothing
            strMessage = Nothing
            toolkit.runNextThread()
        End Try
        Log.WriteToLogExtra("toDMS: Stop AutoFolderToDMS")

    End Sub

    ''' <summary>
    ''' Exports the selected notes according to indexMode, honoring checkedlist, dragdropItemName
    ''' and saveTo. The message is exported through a temporary copy that is deleted again through
    ''' MAPI, and the agent and server run once at the end.
    ''' </summary>
    Public Sub UploadSelectedMailsTo()
        Log.WriteToLogExtra("toDMS: Start UploadSelectedMailsTo")
        Dim strVarPart, l As String
        Dim itemdeleted As Boolean
        Dim strMessage As String
        Dim objSafeMailItem As Redemption.SafeMailItem

        Try
            itemdeleted = False
            ' This one wrapper is reused for every message copy in the loop and released after the
            ' loop.
            objSafeMailItem = CreateObject("Redemption.SafeMailItem")

            Try
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 09 " & ex.Message, True)
                Exit Sub
            End Try

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")
            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If

            form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van bestanden.", "Proccessing files."), "OpenIMS Outlook Integration", ToolTipIcon.Info)

            Try

                Dim objItem As Object
                Dim count As Integer = 0
                Dim msgCount As Integer = 0
                Log.WriteToLog("Start reading selection" & vbNewLine & "Length is: " & selection.Count)

                For Each objItem In selection
                    Log.WriteToLog("Start Checking Objects")
                    ' Counts every selected item, notes or not, so the number in KeyToFind is the
                    ' item's 1-based position in the selection.
                    msgCount = msgCount + 1

                    If (objItem.MessageClass = "IPM.Note") Then
                        Log.WriteToLog("obj found")

                        Dim etxlen As Long
                        Dim extension As String
                        ' Modes 2 and 3 export attachments. Mode 3 also falls through into the
                        ' message block further down.
                        If indexMode = 2 Or indexMode = 3 Then
                            Dim attachmentfound As Boolean = False
                            If (objItem.MessageClass = "IPM.Note" Or Left$(objItem.MessageClass, 12) = "IPM.Document") Then

                                attachmentfound = False
                                Dim objSafeItem As Redemption.SafeMailItem = CreateObject("Redemption.SafeMailItem")
                                objSafeItem.Item = objItem
                                Log.WriteToLog("objSafeItem found")
                                Dim att As Redemption.Attachment
                                ' The list size is read once per mail. A count of zero means no
                                ' filtering and no renaming.
                                Dim chkcount As Integer = checkedlist.Count
                                For Each att In objSafeItem.Attachments
                                    If att.Position >= 0 Then
                                        Log.WriteToLog("atm found")
                                        strVarPart = StGuidGen()
                                        Dim strFullNameatmt As String = l & strVarPart
                                        Dim strName As String = att.FileName

                                        ' For the second selected item with attachment "a.pdf" at
                                        ' index 1, the key is "2a.pdf1". The name used is the
                                        ' original file name, before any rename.
                                        KeyToFind = msgCount & strName & att.Index.ToString
                                        etxlen = InStrRev(strName, ".")
                                        extension = Mid(strName, etxlen + 1)

                                        Dim shouldAdd As Boolean = False
                                        ' With a non-empty checked list, an attachment is exported
                                        ' only if its key matches an entry with a non-empty Name.
                                        ' That Name then replaces the file name used for the
                                        ' filters and the manifest.
                                        If chkcount > 0 Then
                                            Dim checkedAttachment = checkedlist.Find(AddressOf FindAttachment)
                                            If checkedAttachment IsNot Nothing Then
                                                Log.WriteToLog("strFullNameCheckedObj found")
                                                If checkedAttachment.Name <> "" Then
                                                    Log.WriteToLog("strFullNameCheckedObj Name found")
                                                    strName = checkedAttachment.Name
                                                    shouldAdd = True
                                                End If

                                            End If
                                            Log.WriteToLog("strFullNameCheckedObj passed")
                                        Else


                                            shouldAdd = True
                                        End If

                                        ' Type 5 is an embedded Outlook item. Its name gets ".msg"
                                        ' appended and the extension is forced to msg, which
                                        ' replaces any name taken from the checked list.
                                        If (att.Type = 5 And extension.Equals("msg") = False) Then
                                            Log.WriteToLog("Embedded attachment with no extension detected. Adding .msg extension.")
                                            strName = att.FileName & ".msg"
                                            extension = "msg"
                                        End If

                                        ' All conditions must hold. The name must equal
                                        ' dragdropItemName when that is set, the image filter must
                                        ' pass, and the checked-list test must have set shouldAdd.
                                        If ((dragdropItemName = "" Or dragdropItemName = strName) And (addin.ignoreImageAttachments = False Or (extension <> "gif" And extension <> "jpg" And extension <> "jpeg" And extension <> "png"))) And shouldAdd = True Then
                                            attachmentfound = True
                                            att.SaveAsFile(strFullNameatmt & "." & extension)
                                            Log.WriteToLog("File saved: " & strFullNameatmt & "." & extension)
                                            ' KeyToFind still holds this attachment's key at this
                                            ' point. The manifest writer uses it to find the same
                                            ' checked-list entry for the custom fields.
                                            writemanifestforattachment(strFullNameatmt, objSafeItem, strName, Me.saveTo)
                                            count += 1
                                            Log.WriteToLog("File marked for upload")
                                        End If

                                    End If
                                Next
                                Try
                                    If attachmentfound Then

                                        ' Mode 2 reads the attflagcolor key. Any other mode that
                                        ' reaches here, which can only be 3, reads ataflagcolor.
                                        Dim tempColor As Integer
                                        If Me.indexMode = 2 Then
                                            tempColor = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "attflagcolor:") + 13, 1))
                                        Else
                                            tempColor = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "ataflagcolor:") + 13, 1))
                                        End If
                                        Dim postcolor As Integer = calculatePost2003Color(tempColor)
                                        Dim category As String = calculateCategory(postcolor)

                                        If category = "" Then

                                            objItem.FlagIcon = tempColor
                                        ElseIf addin.retainSetCategory = False Then
                                            objItem.Categories = category
                                        End If
                                        objItem.save
                                    End If
                                Catch ex As Exception

                                End Try

                                ' Each per-mail wrapper is released and collected before the next
                                ' mail is handled.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeItem)
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End If
                        Else
                            Log.WriteToLog("Mode not 2 or 3")
                        End If
                        If Me.indexMode = 0 Or Me.indexMode = 1 Or Me.indexMode = 3 Or Me.indexMode = 4 Then


                            ' The export works on a copy of the item, which Outlook creates in the
                            ' same folder. The thread waits addin.sleepaftercopy milliseconds
                            ' before wrapping it.
                            Dim objmailitemcopy As Object = objItem.Copy
                            Thread.Sleep(addin.sleepaftercopy)
                            objSafeMailItem.Item = objmailitemcopy
                            Try
                                Dim tempColor As Integer
                                If Me.indexMode = 0 Then
                                    tempColor = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "msgflagcolor:") + 13, 1))
                                ElseIf Me.indexMode = 3 Then
                                    tempColor = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "ataflagcolor:") + 13, 1))
                                Else
                                    tempColor = CInt(Mid(addin.ServerSettings, InStr(addin.ServerSettings, "natflagcolor:") + 13, 1))
                                End If
                                Dim postcolor As Integer = calculatePost2003Color(tempColor)
                                Dim category As String = calculateCategory(postcolor)

                                If category = "" Then

                                    ' The flag or category goes on the original item, not on the
                                    ' copy being exported.
                                    objItem.FlagIcon = tempColor
                                ElseIf addin.retainSetCategory = False Then
                                    objItem.Categories = category
                                End If
                                objItem.save
                            Catch ex As Exception

                            End Try
                            Log.WriteToLog("mailItem found")
                            Dim subject As String = objSafeMailItem.Subject

                            ' When enabled, an MD5 code is appended once. Subjects that already
                            ' contain "[[" are left alone, so a second upload does not add a
                            ' second code.
                            If (addin.AddCodeToSubject = True And subject.Contains("[[") = False) Then

                                Try

                                    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                                    Dim strbytes() As Byte
                                    ' ASCII encoding turns characters outside ASCII into "?", so
                                    ' subjects that differ only in such characters get the same
                                    ' code.
                                    strbytes = System.Text.Encoding.ASCII.GetBytes(subject)

                                    Dim hash As New System.Text.StringBuilder
                                    Dim hashcode As String

                                    strbytes = md5.ComputeHash(strbytes)

                                    For Each var As Byte In strbytes
                                        hash.Append(var.ToString("x2"))
                                    Next

                                    hashcode = hash.ToString

                                    ' The hash is 16 bytes written as 32 lowercase hex digits.
                                    ' "Report" becomes "Report [[<32 hex digits>]]" on both the
                                    ' original and the copy.
                                    subject &= " [[" & hashcode & "]]"
                                    objItem.Subject = subject


                                    objSafeMailItem.Subject = subject
                                    objItem.save
                                    objSafeMailItem.save
                                Catch ex As Exception

                                End Try
                            End If

                            Dim strFullName As String

                            count = count + 1
                            Log.WriteToLog("Mail marked for upload")
                            strVarPart = StGuidGen()
                            strFullName = l & strVarPart

                            ' The same precedence as in UploadEmail applies: strip in mode 3
                            ' unless ignoreStripAttachments is set, and always in mode 4. The copy
                            ' is stripped, not the original.
                            If indexMode = 3 And addin.ignoreStripAttachments = False Or Me.indexMode = 4 Then
                                Do While objSafeMailItem.Attachments.Count > 0
                                    objSafeMailItem.Attachments.Remove(1)
                                Loop
                            End If

                            If (addin.forceHTMLBody = True) Then
                                objSafeMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                            End If
                            objSafeMailItem.SaveAs(strFullName & ".msg", Missing.Value)

                            Log.WriteToLog("Mail saved: " & strFullName & ".msg")

                            writemanifest(strFullName, objSafeMailItem, "msg", Me.saveTo)

                            ' In mode 1 the original is deleted right after its export file is
                            ' written. Errors are ignored.
                            If Me.indexMode = 1 Then
                                Try
                                    objItem.delete
                                    itemdeleted = True
                                Catch ex As Exception

                                End Try
                            End If
                            ' A separate Application object supplies the MAPI session for the
                            ' Redemption session below.
                            Dim tempApp As New Microsoft.Office.Interop.Outlook.Application
                            Dim tempid As String = ""
                            Try
                                Log.WriteToLog("Prep mail copy: " & strFullName & ".msg")
                                ' The copy's subject is suffixed with "deleteme" and its EntryID
                                ' is kept. The copy can then be found and deleted through MAPI
                                ' after its Outlook wrapper is released.
                                objmailitemcopy.Subject &= "deleteme"
                                tempid = objmailitemcopy.EntryID
                                objmailitemcopy.Save()
                                Log.WriteToLog("Prep mail copy done: " & strFullName & ".msg")
                            Catch ex As Exception
                                Log.WriteToLog(ex)
                            End Try
                            Try
                                ' The copy's wrapper is released first. The deletion goes through
                                ' a Redemption session that reuses the MAPI session of the
                                ' Application object created above.
                                Marshal.ReleaseComObject(objmailitemcopy)
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                Dim rdoSession As Redemption.RDOSession

                                rdoSession = CreateObject("Redemption.RDOSession")
                                rdoSession.MAPIOBJECT = tempApp.Session.MAPIOBJECT
                                Dim objRDOMail As Redemption.RDOMail
                                Log.WriteToLog("Cleanup #1:")
                                Try
                                    objRDOMail = rdoSession.GetMessageFromID(tempid)
                                    ' The flag is set before Delete is called, so it is True even
                                    ' if Delete throws. This makes the cleanup after the loop skip
                                    ' the discard.
                                    maildeleted = True
                                    objRDOMail.Delete(0)
                                    itemdeleted = True
                                Catch ex As Exception
                                    Log.WriteToLog("MessageId wasn't found")

                                End Try
                            Catch ex As Exception
                                Log.WriteToLog(ex)
                            End Try


                        Else
                            Log.WriteToLog("Mode not 0 or 1 or 3 or 4")
                        End If
                    Else
                        Log.WriteToLog("obj not found")
                    End If
                Next

                ' The discard and release run only if no copy was deleted through MAPI. If an item
                ' was deleted, Close is not called on the wrapped item.
                If maildeleted = False Then
                    Try
                        If itemdeleted = False And objSafeMailItem.Item IsNot Nothing Then
                            objSafeMailItem.Item.close(Outlook.OlInspectorClose.olDiscard)
                        End If
                        Marshal.ReleaseComObject(objSafeMailItem)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Log.WriteToLog("Cleanup #2:")
                    Catch ex As Exception
                        Log.WriteToLog(ex)
                    End Try
                End If

                Log.WriteToLog("Files to upload: " & count)

                ' One agent run and one server call cover every file from all selected items.
                If (count > 0) Then

                    If (count = 1) Then
                        strMessage = toolkit.ML(" bestand", " file")
                    Else
                        strMessage = toolkit.ML(" bestanden", " files")
                    End If

                    form.changeStatus(count & strMessage & toolkit.ML(" te gaan.", " to go."), False)

                    CallTransferAgent()

                    processServerSide()
                End If

                inputOutlook = Nothing
                l = Nothing
            Catch ex As Exception
                ' Failures in the loop show the message and stack trace in a message box, then log
                ' and report them in the status window.
                MessageBox.Show(ex.StackTrace & vbNewLine & ex.Message)
                Log.WriteToLog(ex)
                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 10 " & ex.Message, True)
            End Try
            toolkit.runNextThread()
        Catch ex As Exception
            Log.WriteToLog(ex)
            form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 11 " & ex.Message, True)
            toolkit.runNextThread()
        End Try
        Log.WriteToLogExtra("toDMS: Stop UploadSelectedMailsTo")
    End Sub

    ''' <summary>
    ''' Predicate for List.Find. It returns True when the entry's Key equals KeyToFind, so the first
    ''' matching entry in the list is returned.
    ''' </summary>
    Private Function FindAttachment(ByVal Att As ThisAttachment) As Boolean
        Log.WriteToLogExtra("toDMS: Start FindAttachment")
        If Att.Key = KeyToFind Then
            Return True
        Else
            Return False
        End If
    End Function


#End Region

#Region "3.2 Write Manifest file"
    ''' <summary>
    ''' Turns a display string such as To or CC into addresses. The string is split on "; ". Parts
    ''' containing "@" are kept as they are. Other parts are matched by display name against all
    ''' recipients of the item and replaced by the SMTP address, or by the placeholder "Onbekend"
    ''' when nothing matches. An empty input returns "".
    ''' </summary>
    Private Function retrieveAddresses(strNames As String, objItem As Redemption.SafeMailItem) As String
        Log.WriteToLogExtra("toDMS: Start retrieveAddresses")

        Dim recipient As Redemption.SafeRecipient
        Dim tcount As Integer
        Dim retVal As String = ""
        If strNames <> "" Then

            Dim values() As String = Split(strNames, "; ")
            Dim intLoopIndex As Integer
            For intLoopIndex = 0 To values.Length - 1
                If values(intLoopIndex).Contains("@") Then
                    retVal &= values(intLoopIndex)
                Else
                    Dim found As Boolean = False

                    ' The match runs over every recipient of the message, not only those of the
                    ' field being resolved. A display name that appears in both To and CC resolves
                    ' the same way in both.
                    For tcount = 1 To objItem.Recipients.Count
                        recipient = objItem.Recipients.Item(tcount)
                        If recipient.Name = values(intLoopIndex) Then
                            Try
                                retVal &= recipient.AddressEntry.SMTPAddress
                                found = True
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                    If found = False Then
                        retVal &= "Onbekend"
                    End If
                End If
                ' The separator is added after every part except the last. Two parts give
                ' "<first>; <second>" with no trailing separator.
                If intLoopIndex <> values.Length - 1 Then
                    retVal &= "; "
                End If
            Next
        End If
        Log.WriteToLogExtra("toDMS: Stop retrieveAddresses")
        Return retVal
    End Function
    ''' <summary>
    ''' Writes "&lt;strFilename&gt;.manifest" beside the saved file. The manifest is a sequence of
    ''' pairs: a key line, then its value line. Later keys include CATEGORY, TARGETDIR, the Base64
    ''' body and any metadatafields entries. File.CreateText overwrites an existing manifest with
    ''' the same name.
    ''' </summary>
    Private Sub writemanifest(strFilename As String, objItem As Redemption.SafeMailItem, Optional fileType As String = "msg", Optional targetDir As String = "")
        Log.WriteToLogExtra("toDMS: Start writemanifest")
        Dim objStreamWriter As StreamWriter

        objStreamWriter = File.CreateText(strFilename & ".manifest")

        objStreamWriter.Write("PLUGINTYPE" & vbNewLine)
        objStreamWriter.Write("Outlook" & vbNewLine)
        objStreamWriter.Write("TYPE" & vbNewLine)
        objStreamWriter.Write(fileType & vbNewLine)
        objStreamWriter.Write("NAME" & vbNewLine)
        objStreamWriter.Write(objItem.Subject & vbNewLine)

        objStreamWriter.Write("SUBJECT" & vbNewLine)
        objStreamWriter.Write(objItem.Subject & vbNewLine)

        objStreamWriter.Write("DATERECEIVED" & vbNewLine)
        objStreamWriter.Write(objItem.ReceivedTime & vbNewLine)

        objStreamWriter.Write("DATERECEIVEDINV" & vbNewLine)
        ' Each date is written twice: as the raw value converted with the current culture, and in
        ' the fixed sortable form "yyyy-MM-dd HH:mm:ss", which does not depend on regional
        ' settings.
        objStreamWriter.Write(Format(Convert.ToDateTime(objItem.ReceivedTime), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("DATESENT" & vbNewLine)
        objStreamWriter.Write(objItem.SentOn & vbNewLine)

        objStreamWriter.Write("DATESENTINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objItem.SentOn), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("SENDER" & vbNewLine)
        ' If the sender cannot be read, the placeholder "Onbekend" is written so the key still has
        ' its value line.
        Try
            objStreamWriter.Write(objItem.Sender.Name & vbNewLine)
        Catch ex As Exception
            objStreamWriter.Write("Onbekend" & vbNewLine)
        End Try

        objStreamWriter.Write("SENDEREMAIL" & vbNewLine)
        Try
            objStreamWriter.Write(objItem.Sender.SMTPAddress & vbNewLine)
        Catch ex As Exception
            objStreamWriter.Write("Onbekend" & vbNewLine)
        End Try

        objStreamWriter.Write("TO" & vbNewLine)
        objStreamWriter.Write(objItem.To & vbNewLine)

        objStreamWriter.Write("TOEMAIL" & vbNewLine)
        ' The display list and the resolved address list are written under separate keys, with the
        ' same order of entries.
        Dim resultstring As String = retrieveAddresses(objItem.To, objItem)
        objStreamWriter.Write(resultstring & vbNewLine)

        objStreamWriter.Write("CC" & vbNewLine)
        objStreamWriter.Write(objItem.CC & vbNewLine)

        objStreamWriter.Write("CCEMAIL" & vbNewLine)
        Dim resultstringCC As String = retrieveAddresses(objItem.CC, objItem)
        objStreamWriter.Write(resultstringCC & vbNewLine)

        objStreamWriter.Write("BCC" & vbNewLine)
        objStreamWriter.Write(objItem.BCC & vbNewLine)

        objStreamWriter.Write("BCCEMAIL" & vbNewLine)
        Dim resultstringBCC As String = retrieveAddresses(objItem.BCC, objItem)
        objStreamWriter.Write(resultstringBCC & vbNewLine)

        objStreamWriter.Write("CATEGORY" & vbNewLine)
        objStreamWriter.Write(objItem.Categories & vbNewLine)

        objStreamWriter.Write("TARGETDIR" & vbNewLine)
        objStreamWriter.Write(targetDir & vbNewLine)
        Log.WriteToLog("TARGETDIR: " & targetDir)
        Dim msgBody As String = objItem.Body
        ' The body is Base64 encoded as UTF-8, so line breaks in the body do not break the
        ' one-value-per-line layout. An empty body becomes an empty line.
        msgBody = Me.base64Encode(msgBody)

        objStreamWriter.Write("BODY" & vbNewLine)
        objStreamWriter.Write(msgBody & vbNewLine)

        ' Entries are enumerated as dictionary entries and read late-bound through key and value.
        If metadatafields IsNot Nothing Then
            For Each item As Object In metadatafields
                objStreamWriter.Write(item.key & vbNewLine)
                objStreamWriter.Write(item.value & vbNewLine)
            Next
        End If


        objStreamWriter.Flush()
        objStreamWriter.Close()
        Log.WriteToLog("Manifest for mail saved: " & strFilename & ".manifest")
        Log.WriteToLogExtra("toDMS: Stop writemanifest")
    End Sub

    ''' <summary>
    ''' Manifest for one saved attachment of a Redemption-wrapped mail. TYPE is the extension, NAME
    ''' and SUBJECT are the base name, and the dates, sender and recipients come from the parent
    ''' mail. It ends with TARGETDIR, metadatafields and the custom fields of the checked-list entry
    ''' matching KeyToFind.
    ''' </summary>
    Private Sub writemanifestforattachment(strFilenameatmt As String, objItem As Redemption.SafeMailItem, strname As String, Optional targetDir As String = "")
        Log.WriteToLogExtra("toDMS: Start writemanifestforattachment(v1)")
        Dim objStreamWriter As StreamWriter
        objStreamWriter = File.CreateText(strFilenameatmt & ".manifest")

        Dim etxlen As Long
        Dim strExt As String
        Dim strFileName As String = strname
        etxlen = InStrRev(strFileName, ".")
        ' A name without a dot is all NAME, with an empty TYPE.
        If etxlen = 0 Then etxlen = Len(strFileName) + 1
        strExt = Mid(strFileName, etxlen + 1)

        ' For "report.final.pdf", etxlen is 13, TYPE is "pdf" and the name is "report.final". For
        ' "readme", the adjusted etxlen is 7, the name is "readme" and TYPE is empty.
        Dim filename As String = Left(strname, etxlen - 1)
        ' From here on, a failing statement is skipped instead of throwing. The writer is still
        ' closed at the end even when a property read or the lookup fails.
        On Error Resume Next

        objStreamWriter.Write("PLUGINTYPE" & vbNewLine)
        objStreamWriter.Write("Outlook" & vbNewLine)
        objStreamWriter.Write("TYPE" & vbNewLine)
        objStreamWriter.Write(strExt & vbNewLine)
        objStreamWriter.Write("NAME" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("SUBJECT" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("DATERECEIVED" & vbNewLine)
        objStreamWriter.Write(objItem.ReceivedTime)
        objStreamWriter.Write(vbNewLine)

        objStreamWriter.Write("DATERECEIVEDINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objItem.ReceivedTime), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("DATESENT" & vbNewLine)
        objStreamWriter.Write(objItem.SentOn & vbNewLine)

        objStreamWriter.Write("DATESENTINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objItem.SentOn), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("SENDER" & vbNewLine)
        objStreamWriter.Write(objItem.Sender.Name & vbNewLine)

        objStreamWriter.Write("SENDEREMAIL" & vbNewLine)
        Dim strSenderemail As String = objItem.Sender.SMTPAddress
        If strSenderemail = "" Then
            strSenderemail = "Onbekend"
        End If

        objStreamWriter.Write(strSenderemail & vbNewLine)

        objStreamWriter.Write("TO" & vbNewLine)
        objStreamWriter.Write(objItem.To & vbNewLine)

        objStreamWriter.Write("TOEMAIL" & vbNewLine)
        Dim resultstring As String = retrieveAddresses(objItem.To, objItem)
        objStreamWriter.Write(resultstring & vbNewLine)

        objStreamWriter.Write("CC" & vbNewLine)
        objStreamWriter.Write(objItem.CC & vbNewLine)

        objStreamWriter.Write("CCEMAIL" & vbNewLine)
        Dim resultstringCC As String = retrieveAddresses(objItem.CC, objItem)
        objStreamWriter.Write(resultstringCC & vbNewLine)

        objStreamWriter.Write("BCC" & vbNewLine)
        objStreamWriter.Write(objItem.BCC & vbNewLine)

        objStreamWriter.Write("BCCEMAIL" & vbNewLine)
        Dim resultstringBCC As String = retrieveAddresses(objItem.BCC, objItem)
        objStreamWriter.Write(resultstringBCC & vbNewLine)

        objStreamWriter.Write("TARGETDIR" & vbNewLine)
        objStreamWriter.Write(targetDir & vbNewLine)

        If metadatafields IsNot Nothing Then
            For Each item As Object In metadatafields
                objStreamWriter.Write(item.key & vbNewLine)
                objStreamWriter.Write(item.value & vbNewLine)
            Next
        End If

        ' Names and values are split on commas and paired by position. Names "a,b" with values
        ' "1,2" write the pairs a/1 and b/2. Spaces inside an entry are kept, because only the
        ' whole string is trimmed.
        Dim att As ThisAttachment = checkedlist.Find(AddressOf FindAttachment)
        Dim names() As String = att.CustomFieldNames.Trim.Split(",")
        Dim values() As String = att.CustomFieldValues.Trim.Split(",")

        For i As Int16 = 0 To names.Length - 1
            objStreamWriter.Write(names(i) & vbNewLine)
            objStreamWriter.Write(values(i) & vbNewLine)
        Next
        Log.WriteToLog("Manifest for file saved: " & strFilenameatmt & ".manifest")
        objStreamWriter.Close()
        Log.WriteToLogExtra("toDMS: Stop writemanifestforattachment(v1)")
    End Sub

    ''' <summary>
    ''' Variant for a single Outlook attachment. It wraps the attachment's parent mail in Redemption
    ''' to read the mail fields. It writes TARGET and TARGETTYPE instead of TARGETDIR, and leaves
    ''' out CATEGORY and metadatafields.
    ''' </summary>
    Private Sub writemanifestforattachment(strFilenameatmt As String, objItem As Outlook.Attachment, strname As String, target As String, targettype As String)
        Log.WriteToLogExtra("toDMS: Start writemanifestforattachment(v2)")
        Dim objStreamWriter As StreamWriter
        objStreamWriter = File.CreateText(strFilenameatmt & ".manifest")

        Dim etxlen As Long
        Dim strExt As String
        Dim strFileName As String = strname
        etxlen = InStrRev(strFileName, ".")
        ' A name without a dot is all NAME, with an empty TYPE.
        If etxlen = 0 Then etxlen = Len(strFileName) + 1
        strExt = Mid(strFileName, etxlen + 1)
        ' The attachment's Parent is its mail item. The dates, sender and recipients all come from
        ' that mail.
        Dim parentItem As Outlook.MailItem = objItem.Parent
        Dim objSafeMailItem As Redemption.SafeMailItem = CreateObject("Redemption.SafeMailItem")
        objSafeMailItem.Item = parentItem
        Dim filename As String = Left(strname, etxlen - 1)
        On Error Resume Next

        objStreamWriter.Write("PLUGINTYPE" & vbNewLine)
        objStreamWriter.Write("Outlook" & vbNewLine)
        objStreamWriter.Write("TYPE" & vbNewLine)
        objStreamWriter.Write(strExt & vbNewLine)
        objStreamWriter.Write("NAME" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("SUBJECT" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("DATERECEIVED" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.ReceivedTime)
        objStreamWriter.Write(vbNewLine)

        objStreamWriter.Write("DATERECEIVEDINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objSafeMailItem.ReceivedTime), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("DATESENT" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.SentOn & vbNewLine)

        objStreamWriter.Write("DATESENTINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objSafeMailItem.SentOn), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("SENDER" & vbNewLine)

        objStreamWriter.Write(objSafeMailItem.Sender.Name & vbNewLine)

        objStreamWriter.Write("SENDEREMAIL" & vbNewLine)
        Dim strSenderemail As String = objSafeMailItem.Sender.SMTPAddress
        If strSenderemail = "" Then strSenderemail = "Onbekend"

        objStreamWriter.Write(strSenderemail & vbNewLine)

        objStreamWriter.Write("TO" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.To & vbNewLine)

        objStreamWriter.Write("TOEMAIL" & vbNewLine)
        Dim resultstring As String = retrieveAddresses(objSafeMailItem.To, objSafeMailItem)
        objStreamWriter.Write(resultstring & vbNewLine)

        objStreamWriter.Write("CC" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.CC & vbNewLine)

        objStreamWriter.Write("CCEMAIL" & vbNewLine)
        Dim resultstringCC As String = retrieveAddresses(objSafeMailItem.CC, objSafeMailItem)
        objStreamWriter.Write(resultstringCC & vbNewLine)

        objStreamWriter.Write("BCC" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.BCC & vbNewLine)

        objStreamWriter.Write("BCCEMAIL" & vbNewLine)
        Dim resultstringBCC As String = retrieveAddresses(objSafeMailItem.BCC, objSafeMailItem)
        objStreamWriter.Write(resultstringBCC & vbNewLine)

        ' TARGETTYPE is "folder" or "file", as chosen by UploadThisAttachment from
        ' savetoDestinationType.
        objStreamWriter.Write("TARGET" & vbNewLine)
        objStreamWriter.Write(target & vbNewLine)

        objStreamWriter.Write("TARGETTYPE" & vbNewLine)
        objStreamWriter.Write(targettype & vbNewLine)

        ' The custom fields come from the checked-list entry that matches KeyToFind.
        Dim attrib As ThisAttachment = checkedlist.Find(AddressOf FindAttachment)
        Dim names() As String = attrib.CustomFieldNames.Trim.Split(",")
        Dim values() As String = attrib.CustomFieldValues.Trim.Split(",")

        For i As Int16 = 0 To names.Length - 1
            objStreamWriter.Write(names(i) & vbNewLine)
            objStreamWriter.Write(values(i) & vbNewLine)
        Next
        objStreamWriter.Close()
        ' The wrapper created above is released and collected after the file is closed.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeMailItem)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Log.WriteToLogExtra("toDMS: Start writemanifestforattachment(v2)")
    End Sub
    ''' <summary>
    ''' Manifest for a whole message saved as .msg. The name is taken from strname, the fields are
    ''' read through a Redemption wrapper, and TARGET and TARGETTYPE are written. It uses the same
    ''' file name as writemanifest, so calling it afterwards replaces that manifest.
    ''' </summary>
    Private Sub writemanifestforEmail(strFilenameatmt As String, objItem As Outlook.MailItem, strname As String, target As String, targettype As String)
        Log.WriteToLogExtra("toDMS: Start writemanifestforEmail")
        Dim objStreamWriter As StreamWriter
        objStreamWriter = File.CreateText(strFilenameatmt & ".manifest")

        Dim etxlen As Long
        Dim strExt As String
        Dim strFileName As String = strname
        etxlen = InStrRev(strFileName, ".")
        strExt = Mid(strFileName, etxlen + 1)
        Dim objSafeMailItem As Redemption.SafeMailItem = CreateObject("Redemption.SafeMailItem")
        objSafeMailItem.Item = objItem
        ' The caller passes "<subject>.msg", so the last dot is always the one added. Subject
        ' "v1.2" gives TYPE "msg" and NAME "v1.2".
        Dim filename As String = Left(strname, etxlen - 1)
        On Error Resume Next

        objStreamWriter.Write("PLUGINTYPE" & vbNewLine)
        objStreamWriter.Write("Outlook" & vbNewLine)
        objStreamWriter.Write("TYPE" & vbNewLine)
        objStreamWriter.Write(strExt & vbNewLine)
        objStreamWriter.Write("NAME" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("SUBJECT" & vbNewLine)
        objStreamWriter.Write(filename & vbNewLine)

        objStreamWriter.Write("DATERECEIVED" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.ReceivedTime)
        objStreamWriter.Write(vbNewLine)

        objStreamWriter.Write("DATERECEIVEDINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objSafeMailItem.ReceivedTime), "yyyy-MM-dd HH:mm:ss") & vbNewLine)

        objStreamWriter.Write("DATESENT" & vbNewLine)
        ' The sent date comes from the Outlook item itself. The received date above comes from the
        ' Redemption wrapper.
        objStreamWriter.Write(objItem.SentOn & vbNewLine)

        objStreamWriter.Write("DATESENTINV" & vbNewLine)
        objStreamWriter.Write(Format(Convert.ToDateTime(objItem.SentOn), "yyyy-MM-dd HH:mm:ss") & vbNewLine)
        objStreamWriter.Write("SENDER" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.Sender.Name & vbNewLine)

        objStreamWriter.Write("SENDEREMAIL" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.Sender.SMTPAddress & vbNewLine)

        objStreamWriter.Write("TO" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.To & vbNewLine)

        objStreamWriter.Write("TOEMAIL" & vbNewLine)
        Dim resultstring As String = retrieveAddresses(objSafeMailItem.To, objSafeMailItem)
        objStreamWriter.Write(resultstring & vbNewLine)

        objStreamWriter.Write("CC" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.CC & vbNewLine)

        objStreamWriter.Write("CCEMAIL" & vbNewLine)
        Dim resultstringCC As String = retrieveAddresses(objSafeMailItem.CC, objSafeMailItem)
        objStreamWriter.Write(resultstringCC & vbNewLine)

        objStreamWriter.Write("BCC" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.BCC & vbNewLine)

        objStreamWriter.Write("BCCEMAIL" & vbNewLine)
        Dim resultstringBCC As String = retrieveAddresses(objSafeMailItem.BCC, objSafeMailItem)
        objStreamWriter.Write(resultstringBCC & vbNewLine)

        objStreamWriter.Write("CATEGORY" & vbNewLine)
        objStreamWriter.Write(objSafeMailItem.Categories & vbNewLine)

        objStreamWriter.Write("TARGET" & vbNewLine)
        objStreamWriter.Write(target & vbNewLine)

        objStreamWriter.Write("TARGETTYPE" & vbNewLine)
        objStreamWriter.Write(targettype & vbNewLine)

        objStreamWriter.Close()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(objSafeMailItem)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Log.WriteToLogExtra("toDMS: Stop writemanifestforEmail")
    End Sub

#End Region

#Region "3.3 Upload Attachment"
    ''' <summary>
    ''' Returns the lowercase short-path form of the temp directory, always ending in "\". A
    ''' non-empty TempDir value under the user's settings key in the registry replaces the system
    ''' temp path. The clip folders and the agent command file are built on this result.
    ''' </summary>
    Private Function GetTempDir() As String
        Log.WriteToLogExtra("toDMS: Start GetTempDir")
        Dim tempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp
        Dim rV As String
        Dim tD As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "TempDir", Nothing)
        Dim tR As Integer
        Dim tempDir2 As String = LCase(tempDir)
        ' The buffer has 100 spaces and its length is passed to the API. Only the first tR
        ' characters are kept.
        Dim sb As String = Space(100)
        If Not (tD Is Nothing) AndAlso tD.Length > 0 Then
            tempDir2 = tD
        End If

        ' The short form contains no spaces, so the path can be placed in the agent's command line
        ' and instruction file as it is.
        tR = GetShortPathName(tempDir2, sb, 100)
        rV = LCase(Left(sb, tR))
        ' If the API returns 0, Left yields "" and the result is just "\".
        If Not Right(rV, 1) = "\" Then rV = rV & "\"
        Log.WriteToLogExtra("toDMS: Stop GetTempDir")
        Return rV
    End Function

    ''' <summary>
    ''' GetAttr throws for a missing path. On Error Resume Next then skips the assignment, so bR
    ''' keeps its default of False. An existing file that is not a directory also gives False.
    ''' </summary>
    Private Function DirExists(strname As String) As Boolean
        Log.WriteToLogExtra("toDMS: Start DirExists")
        On Error Resume Next
        Dim bR As Boolean = ((GetAttr(strname) And FileAttribute.Directory) = FileAttribute.Directory)
        Err.Clear()
        Log.WriteToLogExtra("toDMS: Stop DirExists")
        Return bR
    End Function

    ''' <summary>
    ''' Seconds from the given date literal to Now, both read as local time, with no time-zone
    ''' conversion.
    ''' </summary>
    Private Function UnixTime() As Long
        Dim u As Long = DateDiff("s", "01/01/1970 00:00:00", Now)
        Log.WriteToLogExtra("toDMS: Called UnixTime")
        Return u
    End Function

    ''' <summary>
    ''' A new GUID in the default hyphenated format, 36 characters. Callers use it as a unique base
    ''' name for each exported file and its manifest.
    ''' </summary>
    Private Function StGuidGen() As String
        Log.WriteToLogExtra("toDMS: Start StGuidGen")
        Dim t As String = System.Guid.NewGuid.ToString
        Log.WriteToLogExtra("toDMS: Stop StGuidGen")
        Return t
    End Function

#End Region
#End Region

#Region "4. Settings retrieval and communication with transfer agent"
    ''' <summary>
    ''' Copies the five connection values from the toolkit only when toolkit.GetSettings succeeds.
    ''' On False the fields keep the values from any earlier call.
    ''' </summary>
    Private Function GetSettings() As Boolean
        Log.WriteToLogExtra("toDMS: Start GetSettings")
        'Get settings
        If toolkit.GetSettings() Then
            strKey = toolkit.strKey
            strUserName = toolkit.strUserName
            strSuperGroup = toolkit.strSuperGroup
            strServer = toolkit.strServer
            strOpenIMSExec = toolkit.strOpenIMSExec
            Log.WriteToLogExtra("toDMS: Stop GetSettings return true")
            Return (True)
        End If
        Log.WriteToLogExtra("toDMS: Stop GetSettings return false")
        Return (False)
    End Function

    ''' <summary>
    ''' Writes a one-line instruction file into the temp root, outside the clip folder, so it is not
    ''' uploaded with the clip files. It then runs the configured agent command on that file and
    ''' waits for the process to exit.
    ''' </summary>
    Private Sub CallTransferAgent()
        Log.WriteToLogExtra("toDMS: Start CallTransferAgent")
        'Lets change and call the transferAgent

        form.changeStatus(toolkit.ML("OpenIMS Transfer Agent wordt gestart", "OpenIMS Transfer Agent is starting"), False)

        Dim l As String = GetTempDir()
        Dim strVarPart As String = StGuidGen()
        Dim strCommandFullName As String
        Dim strInstruction As String
        Dim objStreamWriter As StreamWriter
        Dim strCommand As String
        Dim strUploadDir As String
        Dim backslash As String = "\"

        ' This sourcedir is relative, "\<supergroup>\clip\<user>\". It matches the folders built
        ' under the temp directory by the upload methods.
        strUploadDir = backslash & strSuperGroup & backslash & "clip" & backslash & Me.strUserName & backslash

        strCommandFullName = l & strVarPart & ".txt"

        'Create the instruction
        strInstruction = "*1_command*" & "localupload" & "*"
        strInstruction = strInstruction & "1_sourcedir*" & strUploadDir & "*"
        strInstruction = strInstruction & "1_file*bla*1_subs*true*1_server*" & strServer & "**"

        Log.WriteToLog("in CallTransferAgent (strFullName:" & strCommandFullName)
        objStreamWriter = File.CreateText(strCommandFullName)
        objStreamWriter.WriteLine(strInstruction)
        objStreamWriter.Flush()
        objStreamWriter.Close()

        strCommand = strOpenIMSExec

        ' "%1" in the template is replaced by the toolkit arguments and the short path of the
        ' instruction file. A template without "%1" runs with no arguments added.
        strCommand = Replace(strCommand, "%1", " openimstoolkit " & CStr(428685) & " localadvanced " & strCommandFullName)
        Log.WriteToLog("in CallTransferAgent (strCommand: " & strCommand)
        Dim result As Double
        ' The third argument makes Shell wait until the agent exits. processServerSide, called
        ' after this by most workers, therefore runs only once the upload has finished.
        result = Shell(strCommand, AppWinStyle.NormalFocus, True)
        Log.WriteToLogExtra("toDMS: Stop CallTransferAgent")

    End Sub

    ''' <summary>
    ''' Asks the server to process the uploaded clip files by posting the session key as a
    ''' form-encoded request to the gate URL. A WebException triggers up to four retries after waits
    ''' of 1, 10, 20 and 30 seconds. A response that does not end in "ok" raises an exception.
    ''' </summary>
    Private Sub processServerSide()
        Log.WriteToLogExtra("toDMS: Start processServerSide")

        Dim myWebClient As New WebClient()
        If myWebClient Is Nothing Then
            Log.WriteToLog("Could not create myWebClient in toDMS.ProcessServerSide")
        Else
            Log.WriteToLog("MyWebClient created in toDMS.ProcessServerSide")
        End If

        form.changeStatus(toolkit.ML("Bestanden worden in de juiste folder geplaatst", "Files will be put in DMS"), False)
        Dim response As String
        Try
            myWebClient.Headers.Add("content-type", "application/x-www-form-urlencoded")

            ' The URL is built from addin.protocoltouse, then strServer, then the gate path.
            Dim remoteUri As String = addin.protocoltouse & Me.strServer & "/nkit/gate.php"
            Log.WriteToLog("toDMS.ProcessServerSide url is: " & remoteUri)
            ' UploadString performs a POST with the form body. The session key is appended as it
            ' is, without URL encoding.
            response = myWebClient.UploadString(remoteUri, "client=OpenIMSOutlookTransferClient&command=outlook_process_clipboard&sessionkey=" & strKey)
            Log.WriteToLog("toDMS.ProcessServerSide return value is: " & response)
        Catch ex As WebException
            Log.WriteToLog("Exception during myWebClient.UploadString in toDMS.ProcessServerSide")
            Thread.Sleep(1000)


            Try
                myWebClient.Headers.Add("content-type", "application/x-www-form-urlencoded")

                Dim remoteUri As String = addin.protocoltouse & Me.strServer & "/nkit/gate.php"
                Log.WriteToLog("Retry after 1 seconds")
                Log.WriteToLog("toDMS.ProcessServerSide url is: " & remoteUri)
                response = myWebClient.UploadString(remoteUri, "client=OpenIMSOutlookTransferClient&command=outlook_process_clipboard&sessionkey=" & strKey)
                Log.WriteToLog("toDMS.ProcessServerSide return value is: " & response)
            Catch ex1 As WebException
                Log.WriteToLog("Exception during myWebClient.UploadString in toDMS.ProcessServerSide")
                Thread.Sleep(10000)


                Try
                    myWebClient.Headers.Add("content-type", "application/x-www-form-urlencoded")

                    Dim remoteUri As String = addin.protocoltouse & Me.strServer & "/nkit/gate.php"
                    Log.WriteToLog("Retry after 10 seconds")
                    Log.WriteToLog("toDMS.ProcessServerSide url is: " & remoteUri)
                    response = myWebClient.UploadString(remoteUri, "client=OpenIMSOutlookTransferClient&command=outlook_process_clipboard&sessionkey=" & strKey)
                    Log.WriteToLog("toDMS.ProcessServerSide return value is: " & response)
                Catch ex2 As WebException
                    Log.WriteToLog("Exception during myWebClient.UploadString in toDMS.ProcessServerSide")
                    Thread.Sleep(20000)


                    Try
                        myWebClient.Headers.Add("content-type", "application/x-www-form-urlencoded")

                        Dim remoteUri As String = addin.protocoltouse & Me.strServer & "/nkit/gate.php"
                        Log.WriteToLog("Retry after 20 seconds")
                        Log.WriteToLog("toDMS.ProcessServerSide url is: " & remoteUri)
                        response = myWebClient.UploadString(remoteUri, "client=OpenIMSOutlookTransferClient&command=outlook_process_clipboard&sessionkey=" & strKey)
                        Log.WriteToLog("toDMS.ProcessServerSide return value is: " & response)
                    Catch ex3 As WebException
                        Log.WriteToLog("Exception during myWebClient.UploadString in toDMS.ProcessServerSide")
                        Thread.Sleep(30000)


                        Try
                            myWebClient.Headers.Add("content-type", "application/x-www-form-urlencoded")

                            Dim remoteUri As String = addin.protocoltouse & Me.strServer & "/nkit/gate.php"
                            Log.WriteToLog("Retry after 30 seconds")
                            Log.WriteToLog("toDMS.ProcessServerSide url is: " & remoteUri)
                            response = myWebClient.UploadString(remoteUri, "client=OpenIMSOutlookTransferClient&command=outlook_process_clipboard&sessionkey=" & strKey)
                            Log.WriteToLog("toDMS.ProcessServerSide return value is: " & response)
                        Catch ex4 As WebException
                            ' After five failed attempts, about 61 seconds of waiting in all, a
                            ' plain Exception is thrown. The caller's Catch reports it in the
                            ' status window.
                            Throw New Exception(toolkit.ML("Fout tijdens het versturen van de data", "Error while sending data"))
                        End Try
                    End Try
                End Try
            End Try
        End Try

        ' "ok" alone means success. "2 skipped ok" is also accepted, and the text left after
        ' trimming and removing "ok" is shown as skipped items. Any response that does not end in
        ' "ok" is shown and then raises an exception, which stops the caller from deleting
        ' originals.
        If response.EndsWith("ok") = False Then
            MessageBox.Show(response)
            Throw New Exception(toolkit.ML("Bestanden konden niet in de juiste folder worden geplaatst", "Files couldn't be saved in the selected directory"))
        ElseIf response <> "ok" Then
            response = response.Trim.Replace("ok", "")
            MessageBox.Show(response, "Overgeslagen items", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        form.changeStatus(toolkit.ML("Bestanden succesvol opgeslagen", "Files saved succefully"), False)
        Log.WriteToLogExtra("toDMS: Stop processServerSide")
    End Sub

    ''' <summary>
    ''' Saves the single attachment field to the clip folder and writes a manifest with a target. It
    ''' then runs the agent and the server call, and finally lets the next thread run.
    ''' </summary>
    Public Sub UploadThisAttachment()
        Log.WriteToLogExtra("toDMS: Start UploadThisAttachment")
        Dim strVarPart, l As String

        Try
            Try
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 12 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                Throw (New Exception("Thread aborted"))
            End Try

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")

            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If

            form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van bijlage...", "Processing attachment..."), "OpenIMS Outlook Integration", ToolTipIcon.Info)

            Try
                form.changeStatus(toolkit.ML("1 bijlage te gaan.", "1 attachment to go"), False)

                strVarPart = StGuidGen()


                Dim strFullNameatmt As String = l & strVarPart
                Dim etxlen As Long
                Dim strExt As String
                Dim strFileName As String = attachment.FileName
                etxlen = InStrRev(strFileName, ".")

                ' The extension is the text after the last dot. A name without a dot gives the
                ' whole name as the extension.
                strExt = Mid(strFileName, etxlen + 1)

                attachment.SaveAsFile(strFullNameatmt & "." & strExt)
                ' When savetoDestinationType is neither 1 nor 2, no manifest is written, but the
                ' agent and the server are still called.
                If Me.savetoDestinationType = 1 Then
                    writemanifestforattachment(strFullNameatmt, attachment, attachment.FileName, Me.saveTo, "folder")
                ElseIf Me.savetoDestinationType = 2 Then
                    writemanifestforattachment(strFullNameatmt, attachment, attachment.FileName, Me.saveTo, "file")
                End If
                Beep()
                CallTransferAgent()
                processServerSide()
            Catch ex As Exception
                Log.WriteToLog(ex)

                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 13 " & ex.Message, True)

            End Try
            toolkit.runNextThread()
        Catch ex As ThreadAbortException

            toolkit.runNextThread()
        Catch ex As Exception
            ' On other errors the fields are cleared and form is set to Nothing. This path does
            ' not call runNextThread.
            strVarPart = Nothing
            l = Nothing
            savetoDestinationType = Nothing
            attachment = Nothing
            form = Nothing
        End Try
        Log.WriteToLogExtra("toDMS: Stop UploadThisAttachment")
    End Sub

    ''' <summary>
    ''' Saves the email field as .msg in the clip folder, writes its manifest, then runs the agent
    ''' and the server call, following the same thread rules as UploadThisAttachment.
    ''' </summary>
    Public Sub UploadThisEmail()
        Log.WriteToLogExtra("toDMS: Start UploadThisEmail")
        Dim strVarPart, l As String

        Try
            Try
                GetSettings()
            Catch ex As Exception
                Log.WriteToLog(ex)
                MsgBox(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 14 " & vbNewLine & ex.Message, vbOKOnly + vbCritical, toolkit.ML("Fout bij laden", "Error while loading"))
                Throw (New Exception("Thread aborted"))
            End Try

            Dim inputOutlook As Outlook.Application
            inputOutlook = CreateObject("Outlook.Application")

            l = GetTempDir()
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "openims\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strSuperGroup
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & "\clip\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If
            l = l & strUserName & "\"
            If (DirExists(l) = False) Then
                MkDir(l)
            End If

            form.allowClosingForm(False, toolkit.ML("Bezig met verwerken van e-mail...", "Processing e-mail..."), "OpenIMS Outlook Integration", ToolTipIcon.Info)

            Try
                Dim objSafeMailItem As Redemption.SafeMailItem
                objSafeMailItem = CreateObject("Redemption.SafeMailItem")
                objSafeMailItem.Item = Me.email
                form.changeStatus(toolkit.ML("1 e-mail te gaan.", "1 email to go"), False)
                strVarPart = StGuidGen()

                Dim strFullNameatmt As String = l & strVarPart
                If (addin.forceHTMLBody = True) Then
                    objSafeMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                End If
                objSafeMailItem.SaveAs(strFullNameatmt & ".msg", Missing.Value)
                ' writemanifest writes "<name>.manifest" first. For types 1 and 2,
                ' writemanifestforEmail then recreates the same file with TARGET and TARGETTYPE,
                ' so only the second manifest remains.
                writemanifest(strFullNameatmt, objSafeMailItem, "msg", Me.saveTo)
                If Me.savetoDestinationType = 1 Then
                    writemanifestforEmail(strFullNameatmt, email, email.Subject & ".msg", Me.saveTo, "folder")
                ElseIf Me.savetoDestinationType = 2 Then
                    writemanifestforEmail(strFullNameatmt, email, email.Subject & ".msg", Me.saveTo, "file")
                End If
                Beep()
                CallTransferAgent()

                processServerSide()
                ' The wrapper is released after the server call. If the server call throws, the
                ' wrapper is left for the final collection.
                Marshal.ReleaseComObject(objSafeMailItem)
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                Log.WriteToLog(ex)
                form.changeStatus(toolkit.ML("Er is een fout opgetreden: ", "Error occurred: ") & " No. 15 " & ex.Message, True)
            End Try
            toolkit.runNextThread()
        Catch ex As ThreadAbortException
            toolkit.runNextThread()
        Catch ex As Exception
            strVarPart = Nothing
            l = Nothing
            savetoDestinationType = Nothing
            email = Nothing
            form = Nothing
        End Try
        Log.WriteToLogExtra("toDMS: Stop UploadThisEmail")
    End Sub
#End Region

#Region "5. Small functions & outliners"
    ''' <summary>
    ''' UTF-8 bytes encoded as Base64 on a single line, with no inserted line breaks. "Hi" becomes
    ''' "SGk=". Nothing or "" returns "", because Visual Basic treats Nothing as equal to an empty
    ''' string here.
    ''' </summary>
    Private Function base64Encode(ByVal stringToEncode As String) As String
        Log.WriteToLogExtra("toDMS: Start EncodeFunction")
        Dim returnValue As String
        If stringToEncode = Nothing Then
            returnValue = ""
        Else
            Dim bytes1() As Byte = UTF8Encoding.UTF8.GetBytes(stringToEncode)
            returnValue = Convert.ToBase64String(bytes1, Base64FormattingOptions.None)
        End If
        Log.WriteToLogExtra("toDMS: Stop EncodeFunction")
        Return returnValue

    End Function

    ''' <summary>
    ''' Maps the single-digit flag value from the server settings to the category color number used
    ''' by calculateCategory. 1 becomes 9, 2 stays 2, 3 becomes 5, 4 stays 4, 5 becomes 8 and 6
    ''' becomes 1. Any other value becomes 0.
    ''' </summary>
    Private Function calculatePost2003Color(ByVal color As Integer) As Integer
        Log.WriteToLogExtra("toDMS: Start calculatePost2003Color")
        Dim result As Integer
        Select Case color
            Case 1
                result = 9
            Case 2
                result = 2
            Case 3
                result = 5
            Case 4
                result = 4
            Case 5
                result = 8
            Case 6
                result = 1
            Case Else
                result = 0
        End Select
        Log.WriteToLogExtra("toDMS: Stop calculatePost2003Color")
        Return result
    End Function

    ''' <summary>
    ''' Looks through the mail profile's Outlook categories for one whose Color equals truecolor and
    ''' returns its name. If several match, the last one wins. No match, or an error while reading
    ''' the categories, returns "", and the callers then set the flag icon instead.
    ''' </summary>
    Private Function calculateCategory(ByVal truecolor As Integer) As String
        Log.WriteToLogExtra("toDMS: Start calculateCategory")
        Dim returnstring As String = ""
        Try
            For Each item In addin.Application.GetNamespace("MAPI").Categories
                Dim color As Integer = item.Color
                If color.Equals(truecolor) Then
                    returnstring = item.Name
                End If
            Next
        Catch ex As Exception

        End Try
        Log.WriteToLogExtra("toDMS: Stop calculateCategory")
        Return returnstring
    End Function

#End Region

End Class
