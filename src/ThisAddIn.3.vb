Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Threading
Imports System.ComponentModel
''' <summary>
''' Connects Outlook to a DMS server. At startup it builds the shared toolkit. When an explorer is
''' open, it also checks the server, creates buttons and an optional task pane, and from then on
''' reacts to inspectors, explorers, folders and sent mail. Toolbar, inspector and context-menu
''' clicks are matched by Tag and hand the active explorer's selection to toDMS threads or to
''' selection dialogs. Mails addressed to the instruction-file marker are caught when opened,
''' deduplicated by body through processedLinks and run by an Instructions thread, and their
''' leftovers are later purged from Deleted Items. Server lists are fetched once and then cached,
''' and every command-bar edit is wrapped in ChangingBar so the OnUpdate handler ignores the
''' add-in's own changes.
''' </summary>
Public NotInheritable Class ThisAddIn

    ' Note: Outlook no longer raises this event. If you have code that 
    '    must run when Outlook exits, see https://msdn.microsoft.com/en-us/library/office/ff861519.aspx


    Dim WithEvents colInspectors As Outlook.Inspectors
    ''' <summary>
    ''' Holds no value of its own here; the event handlers assign mail and doc from the item an
    ''' inspector opened.
    ''' </summary>
    Dim WithEvents InspectorItem As Outlook.MailItem
    Dim WithEvents explorers As Outlook.Explorers
    Dim WithEvents explorer As Outlook.Explorer
    ''' <summary>
    ''' Starts as Nothing; like the other WithEvents fields, its handlers only fire once an object
    ''' has been assigned to it.
    ''' </summary>
    Dim WithEvents currentExplorer As Outlook.Explorer = Nothing
    ''' <summary>
    ''' Set to an instruction-file mail after it has been handed to a thread, so that mail_Open can
    ''' cancel any later attempt to open that same item.
    ''' </summary>
    Dim WithEvents mail As Outlook.MailItem
    Dim WithEvents doc As Outlook.DocumentItem
    Dim WithEvents folders As Outlook.Folders
    ''' <summary>
    ''' When False, the other button flags in this class decide visibility and the old-style bar is
    ''' not forced on.
    ''' </summary>
    Dim showOldStyleButtons As Boolean = False

    ''' <summary>
    ''' Explorer toolbar buttons; ButtonClick tells them apart by their Tag values, and
    ''' updatebuttonstatus enables or disables them as the selection changes.
    ''' </summary>
    Dim WithEvents buttonMailToDMS As Office.CommandBarButton,
buttonMailToDMSIn As Office.CommandBarButton,
buttonOverwriteExistingdocument As Office.CommandBarButton,
buttonAttachmentToDMS As Office.CommandBarButton
    ''' <summary>
    ''' Per-button permission flags; they start False, so a button counts as allowed only after
    ''' these flags are set from outside this class.
    ''' </summary>
    Dim buttonMailToDMSAllowed As Boolean = False,
buttonMailToDMSInAllowed As Boolean = False,
buttonOverwriteExistingdocumentAllowed As Boolean = False,
buttonAttachmentToDMSAllowed As Boolean = False
    ''' <summary>
    ''' Inspector-window copies of the explorer buttons; they can still be Nothing when ButtonClick
    ''' runs, which is why that method reads their tags inside a Try.
    ''' </summary>
    Dim WithEvents inspButtonMailToDMS As Office.CommandBarButton,
inspButtonAttachmentToDMS As Office.CommandBarButton,
inspButtonMailToDMSIn As Office.CommandBarButton,
inspButtonAddAttachments As Office.CommandBarButton,
inspButtonOverwriteExistingDocument As Office.CommandBarButton
    Dim showButtonsInDetailView As Boolean = False

    Dim showAddAttachmentsButton As boolean = false
    ''' <summary>
    ''' Public options for other classes that read them during uploads; only disableLinkedFolders is
    ''' read in this class, in folders_FolderChange.
    ''' </summary>
    Public ignoreImageAttachments As Boolean = True,
    ignoreStripAttachments As Boolean = False,
usePartialCasetree As Boolean = False,
processAttachments As Boolean = False,
retainSetCategory As Boolean = False,
disableLinkedFolders As Boolean = False
    Public forceHTMLBody As Boolean = False
    Public noSiteOnDoubleclick As Boolean = False,
skipEmailsWithoutAttachments As Boolean = False,
    delayTimeTreeExpandeNode As Integer = 1000
    ''' <summary>
    ''' Panel mode: "none" skips the task pane, "contact" and "advancedinv" load the selected
    ''' sender, "advanced" always shows the pane, and any other value shows it only when LoadData
    ''' found data.
    ''' </summary>
    Public panelToShow As String = "none"
    Public ignoreServerCertificate As Boolean = False,
    useSlowContactPanel As Boolean = False
    Public addtowidth As Integer = 0, addtoheight As Integer = 0, sleepaftercopy As Integer = 0

    ''' <summary>
    ''' Starts as plain http; LLConnectionCheck switches it to https when the first single-try
    ''' request gets no "ok", and it is never switched back.
    ''' </summary>
    Public protocoltouse As String = "http://"
    Dim WithEvents ActiveExplorerCBars As Office.CommandBars
    Dim WithEvents ContextButton As Office.CommandBarButton
    Dim WithEvents ContextButtonDirect As Office.CommandBarButton
    Dim WithEvents ContextButtonAttachment As Office.CommandBarButton
    ''' <summary>
    ''' Cache keys for getActiveItemAndLoadContact; lastentry stops the contact panel from reloading
    ''' while the same item stays selected.
    ''' </summary>
    Public lastcontact As String = "", lastentry As String = ""
    ''' <summary>
    ''' Reflects only the result of the most recent LLConnectionCheck; application_ItemSend reads it
    ''' to leave early without contacting the server.
    ''' </summary>
    Public connected As Boolean = False

    Public ContextButtonAllowed As Boolean = False,
ContextButtonDirectAllowed As Boolean = False,
ContextButtonAttachmentAllowed As Boolean = False

    ''' <summary>
    ''' Enables the ask-to-file prompt for sent mail that does not match
    ''' ProcessSentItemsWhenSubjectContains.
    ''' </summary>
    Public SentEmailToSpecifiedFolder As Boolean = False

    ''' <summary>
    ''' An empty string turns off subject-based processing of sent items; a non-empty value is
    ''' matched with a case-sensitive Contains.
    ''' </summary>
    Public ProcessSentItemsWhenSubjectContains As String = ""
    Public ProcessSentItemsRequiredFields As String = ""
    Public ProcessPlaceByMetadataRequiredFields As String = ""
    ''' <summary>
    ''' Master switch that updatebuttonstatus combines with the item counts; enableButtons changes
    ''' it.
    ''' </summary>
    Public allowUploads As Boolean = True


    Dim WithEvents currentSelection As Outlook.Selection

    Public Log As AddinLog = New AddinLog
    ''' <summary>
    ''' Bodies of instruction-file mails that have already been started; a second open with the same
    ''' body is deleted instead of being run again.
    ''' </summary>
    Public processedLinks As ArrayList = New ArrayList
    ' Global variables & initializations within module.

    Private Sub colInspectors_NewInspector(ByVal Inspector As Outlook.Inspector) Handles colInspectors.NewInspector
        Log.WriteToLogExtra("Start colInspectors_NewInspector")
        ' The whole handler is skipped when the toolkit setting is exactly "yes"; any other value
        ' keeps inspector handling on.
        If Not toolkit.strDisableNewInspector.Equals("yes") Then

            Dim ci = Inspector.CurrentItem
            Log.WriteToLog("Opened object (" + ci.MessageClass + ")")

            If ci.MessageClass = "IPM.Note" Then
                ' The instruction-file marker in the To field separates command mails from normal
                ' mails; normal mails only get inspector buttons.
                If ci.To = "OpenIMSInstructionFile" Then
                    Dim str As String
                    str = ci.Body
                    Log.WriteToLog("colInspectors_NewInspector processedLinks.Contains(str): " + processedLinks.Contains(str).ToString())
                    ' Duplicate path: the item is renamed to the purge subject, saved and deleted,
                    ' so cleanUpRecycleBin can then find it in Deleted Items by subject and
                    ' recipient.
                    If processedLinks.Contains(str) Then
                        ci.Subject = "to be deleted"
                        ci.close(Outlook.OlInspectorClose.olSave)
                        ci.delete()
                        ci = Nothing
                        cleanUpRecycleBin()
                        Log.WriteToLog("colInspectors_NewInspector ignored and closed object")
                    Else
                        ' The body is recorded before the thread starts, so if the same
                        ' instruction opens again during the upload it takes the duplicate path.
                        processedLinks.Add(str)
                        Dim inst As Instructions
                        inst = New Instructions
                        Log.WriteToLog("colInspectors_NewInspector OpenIMSInstructionFile found: " + str.Trim())
                        Try
                            ' Replacing the subject and body with a do-not-close notice changes
                            ' the open item while the background thread works with it; toolkit.ML
                            ' picks the localized text.
                            ci.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                            ci.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                            Dim thread = inst.init(str, toolkit, ci)
                            toolkit.startThread(thread)
                            Log.WriteToLog("colInspectors_NewInspector thread added")
                        Catch ex As Exception
                            Log.WriteToLog("Exception #03 " + ex.Message + vbCrLf + ex.StackTrace)
                        End Try
                        ' Storing the item in the WithEvents mail field makes mail_Open cancel any
                        ' later open of it.
                        mail = CType(ci, Outlook.MailItem)
                    End If
                Else
                    ' Normal mail: add the inspector buttons, then drop this handler's COM
                    ' reference so the item is not kept alive by the add-in.
                    DoMakeButtonsInspector(Inspector)

                    Dim res As Integer

                    ' ReleaseComObject returns the remaining count of runtime-callable-wrapper
                    ' references; the calls below release at most three in total, for example a
                    ' count of 2 after the first call leads to two more releases.
                    res = System.Runtime.InteropServices.Marshal.ReleaseComObject(ci)

                    If res > 0 Then
                        res = System.Runtime.InteropServices.Marshal.ReleaseComObject(ci)
                        If res > 0 Then
                            res = System.Runtime.InteropServices.Marshal.ReleaseComObject(ci)
                        End If
                    End If
                    ' Lets pending finalizers of released COM wrappers run before the handler
                    ' returns.
                    System.GC.WaitForPendingFinalizers()

                End If
                doc = Nothing
            ElseIf Left(ci.MessageClass.ToString, 12) = "IPM.Document" Then
                mail = Nothing
                doc = CType(ci, Outlook.DocumentItem)
            Else
                mail = Nothing
                doc = Nothing
            End If
            ' ci may be Nothing or a released wrapper here, and then reading MessageClass throws.
            Try
                Log.WriteToLog("Closed object (" + ci.MessageClass + ")")
            Catch ex As Exception
                Log.WriteToLog("Closed object")
            End Try

        End If
        Log.WriteToLogExtra("Stop colInspectors_NewInspector")
    End Sub
    Private Sub Application_Quit() Handles Application.Quit
        ' this is realy the best option
        Log.WriteToLog("Plugin has quit")
    End Sub

    ''' <summary>
    ''' Both steps must pass: local settings first, then the server round-trip. When either fails,
    ''' MakeButtons is called before returning False, and every caller stops on False.
    ''' </summary>
    Function ConnectionCheck() As Boolean
        Log.WriteToLog("Begin ConnectionCheck")
        Dim toret As Boolean = False
        If toolkit.CheckSettings() Then
            If LLConnectionCheck() Then
                toret = True
            End If
        End If
        If toret Then
            Log.WriteToLog("ConnectionCheck returned true")
            Return True
        Else
            Log.WriteToLog("ConnectionCheck returned false")
            MakeButtons()
            Return False
        End If

    End Function


    ''' <summary>
    ''' The first single-try request only decides the protocol: without "ok" in the reply,
    ''' protocoltouse becomes https and one more single try is made. Only the final postData reply
    ''' sets connected and the return value, and any reply containing the letters "ok" counts as
    ''' success.
    ''' </summary>
    Function LLConnectionCheck() As Boolean
        Log.WriteToLog("Begin LLConnectionCheck")
        Dim returnValue = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        If InStr(returnValue, "ok") = 0 Then
            protocoltouse = "https://"
            returnValue = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        End If
        returnValue = toolkit.postData("command=outlook_get_clientbuttons", "")
        If InStr(returnValue, "ok") = 0 Then
            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        Else
            Log.WriteToLog("LLConnectionCheck returned true")
            connected = True
            Return True
        End If

    End Function

    Public Sub explorer_SelectionChangeEvent()
        Log.WriteToLogExtra("Start explorer_SelectionChangeEvent")
        ' Selection is indexed from 1, so this reads the first selected item even when several are
        ' selected.
        Dim mailsubject As String = Application.ActiveExplorer().Selection(1).Subject
        If panelToShow = "advanced" Or panelToShow = "contact" Or panelToShow = "advancedinv" Then
            ' The contact lookup runs only while the centre panel is visible, and its failures are
            ' swallowed so that a change of selection never raises to Outlook.
            If controlOpenIMSAdvanced.PanelCenterSpec.Visible Then
                Try
                    getActiveItemAndLoadContact()
                Catch ex As Exception

                End Try
            End If
            If controlOpenIMSAdvanced.PanelCenterSpec.Visible = False Then

            End If

        End If

        Log.WriteToLogExtra("Stop explorer_SelectionChangeEvent")
    End Sub

    ''' <summary>
    ''' Reads the subject, sender name, sender address and entry ID of the first selected item
    ''' through a SafeMailItem created by ProgID. It reloads the panel only when the entry ID
    ''' differs from the last one loaded.
    ''' </summary>
    Public Sub getActiveItemAndLoadContact()
        Log.WriteToLogExtra("Start getActiveItemAndLoadContact")
        Dim subject As String = ""
        Dim displayname As String = ""
        Dim emailaddress As String = ""
        Dim entryid As String = ""
        ' Any failure, such as a selected item with no sender, leaves the four values empty; the
        ' entry-ID test below still runs with an empty ID.
        Try
            Dim aItem = Application.ActiveExplorer().Selection(1)
            Dim SelectedMail As Redemption.SafeMailItem
            SelectedMail = CreateObject("Redemption.SafeMailItem")
            SelectedMail.Item = aItem
            subject = aItem.Subject
            displayname = SelectedMail.Sender.Name
            emailaddress = SelectedMail.Sender.Address
            entryid = aItem.EntryID
        Catch ex As Exception


        End Try
        ' Example: selecting item A loads its contact and stores A's ID, and selecting A again
        ' does nothing. If a read fails, entryid is "", which loads an empty contact once unless
        ' lastentry is already "".
        If Not entryid = lastentry Then
            controlOpenIMSAdvanced.loadContact(subject, displayname, emailaddress)
            lastcontact = displayname
            lastentry = entryid
        End If

        Log.WriteToLogExtra("Stop getActiveItemAndLoadContact")
    End Sub

    Private Sub Application_Startup()
        Log.WriteToLogExtra("Start Application_Startup")
        Log.WriteToLog("Plugin has started")

        Try

            ' The toolkit must exist before any other step, because the connection checks, server
            ' calls and dialogs all go through it.
            toolkit = New OpenIMSToolkit(Me)

            ' The Inbox subfolder collection is stored in a WithEvents field so
            ' folders_FolderChange fires; explorer_BeforeItemPaste later points it at the paste
            ' target's siblings.
            folders = Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Folders

            ' No explorer means Outlook was started only to show one item, so the instruction-file
            ' check runs on the active inspector and no buttons or pane are built.
            If Application.ActiveExplorer Is Nothing Then
                Log.WriteToLog("Application_Startup: Application.ActiveExplorer Is Nothing")
                Dim ci = New Object
                Dim cim = ""
                ' If there is no active inspector, the read fails and cim stays "", so every later
                ' branch just clears mail and doc.
                Try
                    ci = Application.ActiveInspector.CurrentItem
                    cim = ci.MessageClass
                Catch ex As Exception
                    Log.WriteToLog("Error while starting plugin without quit: " + ex.Message)
                End Try
                ' Same duplicate and first-run handling as colInspectors_NewInspector, for the
                ' item that was open at startup.
                If cim = "IPM.Note" Then
                    If ci.To = "OpenIMSInstructionFile" Then
                        Dim str As String = ci.Body
                        Log.WriteToLog("Application_Startup processedLinks.Contains(str): " + processedLinks.Contains(str).ToString())
                        If processedLinks.Contains(str) Then
                            ci.Subject = "to be deleted"
                            ci.close(Outlook.OlInspectorClose.olSave)
                            ci.delete()
                            ci = Nothing
                            cleanUpRecycleBin()
                            Log.WriteToLog("Application_Startup ignored and closed object")
                        Else
                            processedLinks.Add(str)
                            Dim inst As Instructions
                            inst = New Instructions
                            Log.WriteToLog("Application_Startup OpenIMSInstructionFile found: " + str.Trim())
                            Try
                                ci.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                                ci.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                                Dim thread = inst.init(str, toolkit, ci)
                                toolkit.startThread(thread)
                                mail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile thread added")
                            Catch ex As Exception
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile Exception: " + ex.Message + ex.StackTrace)
                            End Try
                            mail = CType(ci, Outlook.MailItem)

                        End If
                    Else
                        mail = Nothing
                    End If
                    doc = Nothing
                Else
                    mail = Nothing
                    doc = Nothing
                End If
                ci = Nothing
            Else
                ' Leaves without buttons or pane when the settings or server check fails;
                ' ConnectionCheck has already called MakeButtons.
                If Not ConnectionCheck() Then
                    Exit Sub
                End If
                MakeButtons()
                If panelToShow <> "none" Then
                    controlOpenIMSAdvanced = New UserControlOpenIMSAdvanced(toolkit, Me, panelToShow)
                    ' Contact modes show the pane at once with the current sender. Other modes
                    ' load the panel data first, and for "advanced" the pane is added even without
                    ' data; the two Ifs below add exactly one pane in that mode.
                    If panelToShow = "contact" Or panelToShow = "advancedinv" Then
                        getActiveItemAndLoadContact()
                        taskpane = CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                        taskpane.Visible = True
                    Else
                        controlOpenIMSAdvanced.LoadData()
                        If controlOpenIMSAdvanced.hasData = False And panelToShow = "advanced" Then
                            taskpane = CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                            taskpane.Visible = True
                        End If
                        If controlOpenIMSAdvanced.hasData Then
                            taskpane = CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                            taskpane.Visible = True
                        Else

                        End If
                    End If
                End If

            End If


        Catch ex As Exception
            ' Startup errors are logged and shown, and any open inspector is closed without saving
            ' so a half-started command mail is not left open.
            Log.WriteToLog("Error while starting plugin: " + ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "OpenIMS Outlook integratie")
            If Application.ActiveInspector IsNot Nothing Then Application.ActiveInspector.close(Outlook.OlInspectorClose.olDiscard)
        End Try
        Log.WriteToLogExtra("Stop Application_Startup")
    End Sub
    ''' <summary>
    ''' Outlook asks for the ribbon through this override; the created ribbon is also kept in
    ''' openimsribbon so other code can reach it.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Log.WriteToLogExtra("Start CreateRibbonExtensibilityObject")
        openimsribbon = New RibbonOpenIMS(Me)
        Log.WriteToLogExtra("Stop CreateRibbonExtensibilityObject")
        Return openimsribbon


    End Function
    ''' <summary>
    ''' ButtonClick works on the explorer selection, so the inspector's item is made the only
    ''' selected item first; if that fails, for example with no explorer, the click acts on whatever
    ''' is already selected.
    ''' </summary>
    Private Sub InspectorButtonClick(ByVal ctrl As Office.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")
        Try

            Application.ActiveExplorer.ClearSelection()
            Application.ActiveExplorer().AddToSelection(Application.ActiveInspector.CurrentItem)

        Catch ex As Exception
        End Try
        ButtonClick(ctrl, Cancel)
        Log.WriteToLogExtra("Stop InspectorButtonClick")
    End Sub
    ''' <summary>
    ''' Central dispatcher: after a passing connection check it compares the clicked control's Tag
    ''' with the explorer and inspector button tags and starts the matching action. Tags of
    ''' inspector buttons not yet made stay "".
    ''' </summary>
    Private Sub ButtonClick(ByVal ctrl As Office.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")
        If ConnectionCheck() = False Then
            Exit Sub
        End If
        Dim TagMailToDMS As String = ""
        Dim TagAttachmentToDMS As String = ""
        Dim TagOverwriteExistingDocument As String = ""
        Dim TagMailToDMSIn As String = ""
        Dim TagAddAttachments As String = ""
        Try
            ' in inspector have not yet been made
            TagMailToDMS = inspButtonMailToDMS.Tag
            TagAttachmentToDMS = inspButtonAttachmentToDMS.Tag
            TagOverwriteExistingDocument = inspButtonOverwriteExistingDocument.Tag
            TagMailToDMSIn = inspButtonMailToDMSIn.Tag
            TagAddAttachments = inspButtonAddAttachments.Tag
        Catch ex As Exception
            Log.WriteToLog("Inspectorbuttons not defined yet")
        End Try

        Log.WriteToLog("Button with tag " + ctrl.Tag + " was clicked in ThisAddIn.ButtonClick")

        ' Whole-mail upload, sent to toDMS with the mode value 2. Attachment upload below uses 1,
        ' and linked-folder drops in folders_FolderChange use 3.
        If ctrl.Tag = buttonMailToDMS.Tag Or ctrl.Tag = TagMailToDMS Then
            Try
                Dim ttdms As toDMS = New toDMS
                toolkit.startThread(ttdms.getThread(Application.ActiveExplorer().Selection, 2, toolkit))
            Catch ex As Exception

            End Try

        ElseIf ctrl.Tag = buttonAttachmentToDMS.Tag Or ctrl.Tag = TagAttachmentToDMS Then
            Try
                Dim atdms As toDMS = New toDMS
                toolkit.startThread(atdms.getThread(Application.ActiveExplorer().Selection, 1, toolkit))
            Catch ex As Exception

            End Try

        ElseIf ctrl.Tag = buttonOverwriteExistingdocument.Tag Or ctrl.Tag = TagOverwriteExistingDocument Then
            Try
                ' Overwrite flow: the user chooses one attachment or one mail from the selection,
                ' then IntelligentLocation returns either an existing file, which wins when set,
                ' or a target folder. The unused argument of getThread is passed as "".
                Dim attachchooser As AttachmentSelect = New AttachmentSelect(toolkit)
                attachchooser.setEmails(Application.ActiveExplorer().Selection)
                attachchooser.ShowDialog()
                ' An attachment choice is checked before a mail choice; when neither is set the
                ' dialog was left without a result and nothing starts.
                If Not attachchooser.resultattachment Is Nothing Then
                    Dim IntelligentLocationWindow As IntelligentLocation = New IntelligentLocation(toolkit, CType(attachchooser.resultattachment, Outlook.Attachment), Me)
                    IntelligentLocationWindow.ShowDialog()
                    If Not IntelligentLocationWindow.retfile = Nothing Then
                        Dim attoth As toDMS = New toDMS
                        toolkit.startThread(attoth.getThread(CType(attachchooser.resultattachment, Outlook.Attachment), "", IntelligentLocationWindow.retfile, toolkit))

                    ElseIf Not IntelligentLocationWindow.retfolder = Nothing Then
                        Dim attoth As toDMS = New toDMS
                        toolkit.startThread(attoth.getThread(CType(attachchooser.resultattachment, Outlook.Attachment), IntelligentLocationWindow.retfolder, "", toolkit))
                    End If
                ElseIf Not attachchooser.resultemail Is Nothing Then
                    Dim IntelligentLocationWindow As IntelligentLocation = New IntelligentLocation(toolkit, CType(attachchooser.resultemail, Outlook.MailItem), Me)
                    IntelligentLocationWindow.ShowDialog()
                    If Not IntelligentLocationWindow.retfile = Nothing Then
                        Dim mailtoth As toDMS = New toDMS
                        toolkit.startThread(mailtoth.getThread(CType(attachchooser.resultemail, Outlook.MailItem), "", IntelligentLocationWindow.retfile, toolkit))

                    ElseIf Not IntelligentLocationWindow.retfolder = Nothing Then
                        Dim mailtoth As toDMS = New toDMS
                        toolkit.startThread(mailtoth.getThread(CType(attachchooser.resultemail, Outlook.MailItem), IntelligentLocationWindow.retfolder, "", toolkit))
                    End If


                End If
            Catch ex As Exception
                MsgBox(ex.Message + ex.StackTrace)
            End Try
        ElseIf ctrl.Tag = buttonMailToDMSIn.Tag Or ctrl.Tag = TagMailToDMSIn Then

            ' The destination window is shown modeless; updateRecentFolders2 must succeed first,
            ' and on failure the rethrow reaches the outer Catch, which closes the window before
            ' it is shown.
            Dim dest As DestinationFolder = toolkit.getDestFolder()

            dest.addin = Me
            Try
                Try
                    dest.updateRecentFolders2()
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Throw ex

                End Try
                dest.Show()
                ' The selection is passed after Show, so the window is already displayed when it
                ' receives the mails.
                dest.setSelection(Application.ActiveExplorer.Selection)
            Catch ex As Exception
                dest.Close()
            End Try

        ElseIf ctrl.Tag = TagAddAttachments Then
            Try

                Dim AddAttachmentsWindow As AddAttachments = toolkit.getAddAttach()
                Try
                    AddAttachmentsWindow.Show()
                Catch ex As Exception
                    Log.WriteToLog("Exception showing AddAttchments")
                End Try

            Catch ex As Exception
                Log.WriteToLog("Exception initializing AddAttachments")
            End Try

        End If
        Log.WriteToLogExtra("Stop InspectorButtonClick")
    End Sub

    ''' <summary>
    ''' Cancels every open of the item held in mail, which is the instruction-file mail after it has
    ''' been handed to a thread.
    ''' </summary>
    Private Sub mail_Open(ByRef Cancel As Boolean) Handles mail.Open
        Log.WriteToLogExtra("mail_Open called")
        Cancel = True
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Log.WriteToLog("ThisAddin.ThisAddin_Shutdown was called")
        ' Removes the add-in's command bar, found by name, from the active explorer on shutdown.
        Application.ActiveExplorer().CommandBars(commandbar.Name).Delete()

    End Sub

    ''' <summary>
    ''' Outlook raises OnUpdate for many command-bar changes, including those made in
    ''' AddContextButton. The IgnoreCommandbarsChanges flag, set by ChangingBar, stops the handler
    ''' from running again while the add-in edits the menu itself.
    ''' </summary>
    Private Sub ActiveExplorerCBars_OnUpdate() Handles ActiveExplorerCBars.OnUpdate

        Log.WriteToLogExtra("Start ActiveExplorerCBars_OnUpdate")
        Dim ContextMenu As Office.CommandBar = Nothing
        If IgnoreCommandbarsChanges Then
            Exit Sub
        End If

        Try
            ' The lookup throws when no context menu is present; ContextMenu then stays Nothing
            ' and nothing is changed.
            ContextMenu = ActiveExplorerCBars.Item("Context Menu")
        Catch ex As Exception
        End Try

        If Not ContextMenu Is Nothing Then
            ' The count made with False drives the two mail buttons, and the count made with True
            ' drives the attachment button. A zero count hides the existing controls, and a hide
            ' that fails because a control was never made is ignored.
            Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer().Selection(), False)
            If aantal > 0 Then
                AddContextButton(ContextMenu, aantal, "email")
                AddContextButton(ContextMenu, aantal, "emaildirect")
            Else
                Try
                    Control.Visible = False
                    ControlDirect.Visible = False
                Catch ex As Exception
                End Try
            End If
            Dim aantalbijlagen As Integer = toolkit.aantalItems(Application.ActiveExplorer().Selection(), True)
            If aantalbijlagen > 0 Then
                AddContextButton(ContextMenu, aantalbijlagen, "attachment")
            Else
                Try
                    ControlAttachment.Visible = False
                Catch ex As Exception
                End Try

            End If

        End If

        Log.WriteToLogExtra("Stop ActiveExplorerCBars_OnUpdate")
    End Sub


    ''' <summary>
    ''' Finds the context button by its Tag and creates it only when missing. Creation is wrapped in
    ''' ChangingBar(False) and ChangingBar(True), and the new control is assigned to a WithEvents
    ''' field so its Click handler fires. An existing control only gets its priority reset, so its
    ''' caption keeps the count from when it was made.
    ''' </summary>
    Private Sub AddContextButton(ByVal ContextMenu As Office.CommandBar, aantal As Integer, type As String)
        Log.WriteToLogExtra("Start AddContextButton")
        If type = "email" Then
            Control = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMS", , )

            If Control Is Nothing Then
                ChangingBar(ContextMenu, False)
                Try
                    ' Removes a leftover control with the same tag; when none exists, FindControl
                    ' gives Nothing, the call throws, and the Catch ignores it.
                    ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMS", , ).delete()
                Catch ex As Exception

                End Try
                Control = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton, , , , )
                ' BeginGroup draws a separator above the first add-in entry in the menu.
                Control.BeginGroup = True
                Control.Tag = "contextMailToDMS"
                If aantal > 1 Then
                    Control.Caption = toolkit.ML("Plaats e-mails in DMS ", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de " + CStr(aantal) + " geselecteerde e-mails in het DMS", "Copy the " + CStr(aantal) + " selected e-mails to DMS")
                Else
                    Control.Caption = toolkit.ML("Plaats e-mail in DMS", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de geselecteerde e-mails in het DMS", "Copy selected e-mails to DMS")
                End If
                Control.Priority = 1
                ' Visibility follows the permission flag at creation time; later changes to the
                ' flag do not affect an existing control.
                If ContextButtonAllowed Then
                    Control.Visible = True
                Else
                    Control.Visible = False
                End If
                ChangingBar(ContextMenu, True)
                ContextButton = Control
                ContextButton.Style = Office.MsoButtonStyle.msoButtonIconAndCaption
                ' Icon and caption style must be set before the picture is shown; getImage returns
                ' Nothing if the icon cannot be converted.
                ContextButton.Picture = getImage()
            Else
                Control.Priority = 1
            End If

        ElseIf type = "emaildirect" Then
            ControlDirect = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMSIn", , )

            If ControlDirect Is Nothing Then
                ChangingBar(ContextMenu, False)
                Try
                    ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMSIn", , ).delete()
                Catch ex As Exception
                End Try
                ControlDirect = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton, , , , )
                ControlDirect.Tag = "contextMailToDMSIn"
                If aantal > 1 Then
                    ControlDirect.Caption = toolkit.ML("Plaats e-mails rechtstreels in DMS ", "Copy directly e-mail to DMS")
                    ControlDirect.TooltipText = toolkit.ML("Plaats de " + CStr(aantal) + " geselecteerde e-mails rechtstreeks in het DMS", "Copy the " + CStr(aantal) + " selected e-mails directly to DMS")
                Else
                    ControlDirect.Caption = toolkit.ML("Plaats e-mail rechtstreeks in DMS", "Copy directly e-mail to DMS")
                    ControlDirect.TooltipText = toolkit.ML("Plaats de geselecteerde e-mails rechtstreeks in het DMS", "Copy selected e-mails directly to DMS")
                End If
                ControlDirect.Priority = 1
                If ContextButtonDirectAllowed Then
                    ControlDirect.Visible = True
                Else
                    ControlDirect.Visible = False
                End If
                ChangingBar(ContextMenu, True)
                ContextButtonDirect = ControlDirect
                ContextButtonDirect.Style = Office.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonDirect.Picture = getImage()
            Else
                ControlDirect.Priority = 1
            End If
        ElseIf type = "attachment" Then
            ' Unlike the mail buttons, no leftover control is deleted before adding the attachment
            ' button.
            ControlAttachment = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextAttachmentToDMS", , )
            If ControlAttachment Is Nothing Then
                ChangingBar(ContextMenu, False)
                ControlAttachment = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton, , , , )
                ControlAttachment.Tag = "contextAttachmentToDMS"
                If aantal > 1 Then
                    ControlAttachment.Caption = toolkit.ML("Plaats bijlagen in DMS", "Copy " + CStr(aantal) + " attachments to DMS")
                    ControlAttachment.TooltipText = toolkit.ML("Plaats de " + CStr(aantal) + " geselecteerde e-mails in het DMS", "Copy the " + CStr(aantal) + " selected e-mails to DMS")
                Else
                    ControlAttachment.Caption = toolkit.ML("Plaats bijlage in DMS", "Copy attchment to DMS")
                    ControlAttachment.TooltipText = toolkit.ML("Plaats de geselecteerde bijlage in het DMS", "Copy selected attachment to DMS")
                End If
                ControlAttachment.Priority = 1
                If ContextButtonAttachmentAllowed Then
                    ControlAttachment.Visible = True
                Else
                    ControlAttachment.Visible = False
                End If
                ChangingBar(ContextMenu, True)
                ContextButtonAttachment = ControlAttachment
                ContextButtonAttachment.Style = Office.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonAttachment.Picture = getImage()
            Else
                ControlAttachment.Priority = 1
            End If
        End If

        Log.WriteToLogExtra("Stop AddContextButton")
    End Sub

    ''' <summary>
    ''' Suppresses ActiveExplorerCBars_OnUpdate while the add-in edits a bar; the Previous flag lets
    ''' ChangingBar put back whatever value was set before.
    ''' </summary>
    Private IgnoreCommandbarsChanges As Boolean
    Private CommandbarProtection As Boolean
    Private PreviousIgnoreCommandbarsChanges As Boolean
    ''' <summary>
    ''' Must be called in pairs, first with False and then with True, on the same bar. The False
    ''' call saves the ignore flag, sets it, and removes only the no-customize bit from Protection.
    ''' The True call restores the flag and puts the bit back if it was set. Without the True call,
    ''' OnUpdate stays disabled.
    ''' </summary>
    Private Sub ChangingBar(ByVal bar As Office.CommandBar, ByVal Restore As Boolean)
        Log.WriteToLogExtra("Start ChangingBar bool=" + Restore.ToString())
        If Restore Then
            ' restore initial states
            IgnoreCommandbarsChanges = PreviousIgnoreCommandbarsChanges
            If CommandbarProtection Then
                ' Do not allow customization
                bar.Protection = (bar.Protection Or Microsoft.Office.Core.MsoBarProtection.msoBarNoCustomize)
            End If
        Else
            PreviousIgnoreCommandbarsChanges = IgnoreCommandbarsChanges
            IgnoreCommandbarsChanges = True
            ' A bitwise And isolates the no-customize bit, so any other protection bits on the bar
            ' are kept unchanged through the remove and the later restore.
            CommandbarProtection =
                ((bar.Protection And Microsoft.Office.Core.MsoBarProtection.msoBarNoCustomize) <> 0)
            If CommandbarProtection Then
                ' Allow customization
                bar.Protection = (bar.Protection And (Not (Microsoft.Office.Core.MsoBarProtection.msoBarNoCustomize)))
            End If
        End If
        Log.WriteToLogExtra("Stop ChangingBar")
    End Sub
    ''' <summary>
    ''' Same action as the explorer mail button: a mode-2 toDMS thread over the current selection,
    ''' with errors ignored.
    ''' </summary>
    Private Sub ContextButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButton.Click
        Log.WriteToLogExtra("Start ContextButton_Click")
        Try

            Dim ttdms As toDMS = New toDMS
            toolkit.startThread(ttdms.getThread(Application.ActiveExplorer().Selection, 2, toolkit))

        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop ContextButton_Click")
    End Sub

    Private Sub ContextButtonDirect_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonDirect.Click
        MsgBox("direct context button clicked")
        ' Passing the explorer button makes ButtonClick match the direct-placement branch by its
        ' Tag.
        ButtonClick(buttonMailToDMSIn, False)
    End Sub

    Private Sub ContextButtonAttachment_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonAttachment.Click
        Log.WriteToLogExtra("Start ContextButtonAttachment_Click")
        Try
            Dim attachtodms As toDMS = New toDMS
            toolkit.startThread(attachtodms.getThread(Application.ActiveExplorer().Selection, 1, toolkit))
        Catch ex As Exception

        End Try
        Log.WriteToLogExtra("Stop ContextButtonAttachment_Click")
    End Sub
    Private Sub explorer_SelectionChange() Handles explorer.SelectionChange

        Log.WriteToLogExtra("Start explorer_SelectionChange")
        Dim activeExplorer As Outlook.Explorer
        activeExplorer = Application.ActiveExplorer
        ' When the last-minute check setting is "yes", button states are left alone on selection
        ' change.
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
        Log.WriteToLogExtra("Stop explorer_SelectionChange")
    End Sub
    Private Sub explorer_FolderSwitch() Handles explorer.FolderSwitch
        Log.WriteToLogExtra("Start explorer_FolderSwitch")
        If panelToShow <> "none" Then
            Dim xpl As Outlook.Explorer
            xpl = Application.ActiveExplorer
            ' The task pane follows the reading pane: it is hidden when the preview pane is off
            ' and shown again when the preview pane is on.
            If Not xpl.IsPaneVisible(Microsoft.Office.Interop.Outlook.OlPane.olPreview) Then
                If taskpane.Visible Then
                    taskpane.Visible = False
                End If
            Else
                If taskpane.Visible = False Then
                    taskpane.Visible = True
                End If
            End If
        End If
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
        Log.WriteToLogExtra("Stop explorer_FolderSwitch")
    End Sub

    ''' <summary>
    ''' Sending is never cancelled here, because cancel is not set. Errors are logged and the send
    ''' goes on. Two exclusive paths follow: a subject match opens the metadata placement window,
    ''' and otherwise an optional prompt offers to file the mail.
    ''' </summary>
    Private Sub application_ItemSend(Item As Object, ByRef cancel As Boolean) Handles Application.ItemSend
        Log.WriteToLogExtra("Start application_ItemSend")

        Log.WriteToLog("ItemSend event called")

        Try
            Log.WriteToLog("ItemSend event: subject=" & Item.Subject & " ProcessSentItemsWhenSubjectContains=" & ProcessSentItemsWhenSubjectContains)

            ' An empty setting skips this branch. The match is case-sensitive, so with the setting
            ' "[dms]" a subject "Re: [DMS]" takes the else branch.
            If (ProcessSentItemsWhenSubjectContains <> "") And (Item.Subject.Contains(ProcessSentItemsWhenSubjectContains)) Then
                Log.WriteToLog("ItemSend event: subject contains requirement met")
                If Not ConnectionCheck() Then
                    Exit Sub
                End If

                ' Only ordinary mail items are handled; meeting requests and other classes leave
                ' without a window.
                If Item.MessageClass <> "IPM.Note" Then _
                    Exit Sub

                Log.WriteToLog("ItemSend event: start call to popup")

                Dim dest = toolkit.getDestOnMeta()
                dest.addin = Me
                dest.setEmail(CType(Item, Outlook.MailItem))
                dest.Show()

                Log.WriteToLog("ItemSend event: end call to popup")

            Else
                ' The prompt path needs inspector handling on and SentEmailToSpecifiedFolder set.
                ' The cached connected flag is tested before any server request, and
                ' ConnectionCheck then confirms the connection.
                If (Not toolkit.strDisableNewInspector.Equals("yes")) And SentEmailToSpecifiedFolder Then

                    Log.WriteToLog("ItemSend event: subject contains requirement NOT met")

                    If Not connected Then
                        Exit Sub
                    End If

                    Dim dest = toolkit.getDestFolder()

                    If Not ConnectionCheck() Then
                        Exit Sub
                    End If

                    If Item.MessageClass <> "IPM.Note" Then _
                        Exit Sub

                    dest.addin = Me
                    Dim answer As MsgBoxResult

                    answer = MsgBox(toolkit.ML("Deze e-mail in het DMS plaatsen?", "Put this e-mail in the DMS?"), MsgBoxStyle.YesNo, toolkit.ML("OpenIMS Outlook registratie", "OpenIMS Outlook registration"))
                    If (answer = MsgBoxResult.Yes) Then

                        ' As in ButtonClick, a failed recent-folder refresh is shown, rethrown and
                        ' ends with the window closed before it is shown.
                        Try
                            Try
                                dest.updateRecentFolders2()
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                Throw ex

                            End Try
                            dest.setEmail(CType(Item, Outlook.MailItem))
                            dest.Show()
                        Catch ex As Exception
                            dest.Close()
                        End Try

                    End If
                End If
            End If
        Catch ex As Exception
            Log.WriteToLog("ItemSend event Exception: " + ex.Message)
        End Try
        Log.WriteToLog("ItemSend event End")
        Log.WriteToLogExtra("Stop application_ItemSend")
        Exit Sub

    End Sub


    ''' <summary>
    ''' Uploads are enabled only when the selection has something to send and allowUploads is True.
    ''' Example: two mails without attachments give a mail count of 2 and an attachment count of 0,
    ''' so the three mail buttons are enabled and the attachment button is disabled.
    ''' </summary>
    Private Sub updatebuttonstatus()
        Log.WriteToLogExtra("Start updatebuttonstatus")
        Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer().Selection(), False)
        If aantal > 0 And allowUploads Then
            buttonMailToDMS.Enabled = True
            buttonMailToDMSIn.Enabled = True
            buttonOverwriteExistingdocument.Enabled = True
        Else
            buttonMailToDMSIn.Enabled = False
            buttonMailToDMS.Enabled = False
            buttonOverwriteExistingdocument.Enabled = False

        End If
        Dim aantalbijlagen As Integer = toolkit.aantalItems(Application.ActiveExplorer().Selection(), True)
        If aantalbijlagen > 0 And allowUploads Then
            buttonAttachmentToDMS.Enabled = True
        Else
            buttonAttachmentToDMS.Enabled = False
        End If
        Log.WriteToLogExtra("Stop updatebuttonstatus")
    End Sub
    ''' <summary>
    ''' Only the direct-placement button changes immediately; the other buttons take the new
    ''' allowUploads value on the next updatebuttonstatus.
    ''' </summary>
    Sub enableButtons(ByVal b As Boolean)
        Log.WriteToLogExtra("Start enableButtons")
        allowUploads = b
        buttonMailToDMSIn.Enabled = b
        Log.WriteToLogExtra("Stop enableButtons")
    End Sub

    ''' <summary>
    ''' The icon resource is placed in an ImageList to get an Image, which ConvertImage turns into
    ''' the IPictureDisp that CommandBarButton.Picture needs. On failure a message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Private Function getImage() As stdole.IPictureDisp
        Log.WriteToLogExtra("Start getImage")
        Dim toReturn As stdole.IPictureDisp = Nothing

        Try

            Dim img As System.Drawing.Icon = My.Resources.save_outlook3

            'In the ImageList i save tha Image img
            Dim imageList As New System.Windows.Forms.ImageList()
            imageList.Images.Add(img)

            'Then I convert the image from the ImageList(0) to an IPictureDisp
            toReturn = ConvertImage.Convert(imageList.Images(0))

        Catch ex As System.Exception
            ' Display error message when Exception occur.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
        Log.WriteToLogExtra("Stop getImage")
        Return toReturn

    End Function
    ''' <summary>
    ''' Records the paste target and repoints the WithEvents folders collection at its siblings, so
    ''' the FolderChange raised by the paste can be matched to this target.
    ''' </summary>
    Private Sub explorer_BeforeItemPaste(ByRef ClipboardContent As Object, ByVal Target As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef Cancel As Boolean) Handles explorer.BeforeItemPaste
        Log.WriteToLogExtra("Start explorer_BeforeItemPaste")
        folders = Target.Parent.Folders
        currentChangedFolder = Target
        Log.WriteToLogExtra("Stop explorer_BeforeItemPaste")
    End Sub

    Private Sub folders_FolderChange(ByVal Folder As Outlook.MAPIFolder) Handles folders.FolderChange
        Log.WriteToLogExtra("Start folders_FolderChange")
        Try
            If Not disableLinkedFolders Then
                ' Only the folder that just received a paste and whose WebViewURL starts with the
                ' 10-character linked-folder prefix starts a mode-3 upload of the selection; other
                ' folder changes are ignored.
                If currentChangedFolder.EntryID = Folder.EntryID And Left(Folder.WebViewURL, 10) = "openims://" Then
                    Dim ttdms As toDMS = New toDMS
                    ttdms.folder = Folder
                    ttdms.addin = Me
                    toolkit.startThread(ttdms.getThread(Application.ActiveExplorer().Selection, 3, toolkit))
                Else
                End If
            End If
        Catch ex As Exception

        End Try
        Log.WriteToLogExtra("Stop folders_FolderChange")
    End Sub

    ''' <summary>
    ''' Nothing means not fetched yet; any string, including "", counts as cached.
    ''' </summary>
    Private metaFields As String

    Private categoryList As String

    ''' <summary>
    ''' Lazy cache: the server is asked only while LoadExtraMetaFields is set and nothing is cached.
    ''' If postData throws, smetafields keeps the Nothing it copied, metaFields stays Nothing and
    ''' the next call tries again; an empty reply is cached and is not fetched again.
    ''' </summary>
    Public Function getMetadataFields() As String
        Log.WriteToLogExtra("Start getMetadataFields")
        Dim smetafields As String = ""
        smetafields = metaFields
        If LoadExtraMetaFields And metaFields Is Nothing Then
            Try
                smetafields = toolkit.postData("command=outlook_get_metadata_fields", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getMetadataFields (command=outlook_get_metadata_fields)")
            End Try
            metaFields = smetafields
        End If
        Log.WriteToLogExtra("Stop getMetadataFields")
        Return smetafields
    End Function



    Private metaFieldsSentItems As String

    Public Function getSentItemMetadataFields() As String
        Log.WriteToLogExtra("Start getSentItemMetadataFields")
        Dim smetafields As String = ""
        smetafields = metaFieldsSentItems
        If LoadMetaFieldsSentItems And metaFieldsSentItems Is Nothing Then
            Try
                smetafields = toolkit.postData("command=outlook_get_sent_item_metadata_fields", "")

            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getSentItemMetadataFields (command=outlook_get_sent_item_metadata_fields)")
            End Try
            ' Visual Basic string equality treats Nothing as "", so an empty reply or a failed
            ' request both turn off further loading of sent-item fields.
            If smetafields = "" Then
                LoadMetaFieldsSentItems = False
            End If
            metaFieldsSentItems = smetafields
        End If
        Log.WriteToLogExtra("Stop getSentItemMetadataFields")
        Return smetafields
    End Function

    Private metaFieldsPlaceBy As String

    ''' <summary>
    ''' Same lazy cache as getMetadataFields, guarded by LoadMetaFieldsPlaceBy; a failed request
    ''' leaves the cache Nothing so the next call retries.
    ''' </summary>
    Public Function getPlaceUsingMetadataFields() As String
        Log.WriteToLogExtra("Start getPlaceUsingMetadataFields")
        Dim pbmetafields As String = ""
        pbmetafields = metaFieldsPlaceBy
        If LoadMetaFieldsPlaceBy And metaFieldsPlaceBy Is Nothing Then
            Try
                pbmetafields = toolkit.postData("command=outlook_place_using_metadata_fields", "")

            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getPlaceUsingMetadataFields (command=outlook_place_using_metadata_fields)")
            End Try

            metaFieldsPlaceBy = pbmetafields
        End If
        Log.WriteToLogExtra("Stop getPlaceUsingMetadataFields")
        Return pbmetafields
    End Function

    ''' <summary>
    ''' Category list cache guarded by LoadCategories; it follows the same Nothing-means-unloaded
    ''' rule as the metadata caches.
    ''' </summary>
    Public Function getCategoryList() As String
        Log.WriteToLogExtra("Start getCategoryList")
        Dim cats As String = ""
        cats = categoryList
        If LoadCategories And categoryList Is Nothing Then
            Try
                cats = toolkit.postData("command=outlook_get_category_list", "")

            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getCategoryList (command=outlook_get_category_list)")
            End Try

            categoryList = cats
        End If
        Log.WriteToLogExtra("Stop getCategoryList")
        Return cats
    End Function

    ''' <summary>
    ''' The folder value is sent without encoding. An empty or failed reply becomes "allow", so
    ''' folder rights default to allowed when the server gives no answer.
    ''' </summary>
    Public Function checkFolderRights(ByVal folder As String) As String
        Log.WriteToLogExtra("Start checkFolderRights folder=" + folder)
        Dim r As String = ""
        Try
            r = toolkit.postData("command=outlook_checkrights_folder&folder=" + folder, "")

        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.checkFolderRights (command=outlook_checkrights_folder)")
        End Try

        If r = "" Then
            r = "allow"
        End If
        Log.WriteToLogExtra("Stop checkFolderRights")
        Return r
    End Function

    ''' <summary>
    ''' Percent is replaced first so the codes made for the other characters are not encoded again.
    ''' Example: "A&amp;B 50%+" becomes "A&amp;B 50%25+", then "A%26B 50%25+", then "A%26B
    ''' 50%25%2B". Spaces and other characters are left as they are.
    ''' </summary>
    Public Function encodeTheString(ByVal TheName As String) As String
        Log.WriteToLogExtra("Start encodeTheString")
        Dim encodedname As String
        encodedname = TheName.Replace("%", "%25").Replace("&", "%26")
        encodeTheString = encodedname.Replace("+", "%2B")
        Log.WriteToLogExtra("Stop encodeTheString")
    End Function

    ''' <summary>
    ''' Only the two titles are encoded; the folder value is sent as given. An empty reply,
    ''' including one caused by a failed request, is returned as "failed".
    ''' </summary>
    Public Function addDmsFolder(ByVal folder As String, shorttitle As String, longtitle As String) As String
        Log.WriteToLogExtra("Start addDmsFolder folder=" + folder)
        Dim r As String = ""
        shorttitle = encodeTheString(shorttitle)
        longtitle = encodeTheString(longtitle)
        Try
            r = toolkit.postData("command=outlook_addfolder&folder=" + folder + "&shorttitle=" + shorttitle + "&longtitle=" + longtitle, "")

        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.addDmsFolder (command=outlook_addfolder)")
        End Try

        If r = "" Then
            r = "failed"
        End If
        Log.WriteToLogExtra("Stop addDmsFolder")
        addDmsFolder = r
    End Function

    ''' <summary>
    ''' Permanently removes instruction-file mails that the duplicate path renamed and deleted,
    ''' matched by both the purge subject and the instruction-file recipient. Deleting an item that
    ''' is already in Deleted Items removes it for good.
    ''' </summary>
    Private Sub cleanUpRecycleBin()
        Log.WriteToLogExtra("Start cleanUpRecycleBin")
        Try

            Dim RecycleBin As Outlook.MAPIFolder
            Dim thing
            RecycleBin = Application.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Backwards by index: deleting an item shifts the ones after it.
            For i As Integer = RecycleBin.Items.Count To 1 Step -1
                thing = RecycleBin.Items(i)
                ' Items that are not mail are skipped without reading Subject or To.
                If thing.MessageClass = "IPM.Note" Then
                    If thing.Subject.Equals("to be deleted") And thing.To.Equals("OpenIMSInstructionFile") Then
                        Log.WriteToLog("cleanUpRecycleBin deleting " & thing.EntryID)
                        thing.Delete()
                    End If
                    thing = Nothing
                End If
            Next

            ' Forces a collection so the COM wrappers made while walking the folder are released.
            System.GC.Collect()

        Catch ex As Exception
            ' Any failure stops the purge and is logged; the remaining items stay in Deleted Items
            ' until the next run.
            Log.WriteToLog(ex)
        End Try
        Log.WriteToLogExtra("Stop cleanUpRecycleBin")
    End Sub

End Class
