' Connects Outlook to a DMS server. At startup it checks the connection, reads the server's
' settings string into flags, builds an "OpenIMS" command bar in the main window and in each
' opened mail, and may show a task pane. Toolbar, context-menu and linked-folder actions read the
' active explorer's selection and either hand a toDMS job to toolkit.startThread or open a
' destination dialog. Inspector buttons first copy the open item into that selection. Mails
' addressed to OpenIMSInstructionFile are run once per body text, and repeats are deleted.
' Explorer and inspector events are hooked only in MakeButtons, which runs only after a successful
' ConnectionCheck.
Imports System
Imports System.Collections.ArrayList
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Outlook
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.Threading
Imports System.Text


Partial Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase
    Friend customTaskPane As Microsoft.Office.Tools.CustomTaskPane
    Friend controlOpenIMSAdvanced As UserControlOpenIMSAdvanced
    ''' <summary>
    ''' Nothing until Application_Startup adds the pane. explorer_FolderSwitch checks it for
    ''' Nothing, while TogglePanel relies on its Try when no pane exists.
    ''' </summary>
    Friend taskpane As Microsoft.Office.tools.CustomTaskPane
    ''' <summary>
    ''' Starts as the subfolders of the Inbox. explorer_BeforeItemPaste re-points it to the paste
    ''' target's sibling collection so that folders_FolderChange is raised for that target.
    ''' </summary>
    Private WithEvents folders As Microsoft.Office.Interop.Outlook.Folders

    ''' <summary>
    ''' colInspectors and explorer are assigned only in MakeButtons. Until then their NewInspector,
    ''' SelectionChange, FolderSwitch and BeforeItemPaste handlers never run.
    ''' </summary>
    Dim WithEvents colInspectors As Microsoft.Office.Interop.Outlook.Inspectors
    Dim WithEvents InspectorItem As Microsoft.Office.Interop.Outlook.MailItem
    Dim WithEvents explorers As Microsoft.Office.Interop.Outlook.Explorers
    Dim WithEvents explorer As Microsoft.Office.Interop.Outlook.Explorer
    Dim WithEvents currentExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing

    ''' <summary>
    ''' Assigning an item here subscribes mail_Open to that item, which then cancels every attempt
    ''' to open it in a window.
    ''' </summary>
    Dim WithEvents mail As Microsoft.Office.Interop.Outlook.MailItem
    Dim WithEvents doc As Microsoft.Office.Interop.Outlook.DocumentItem
    Dim currentChangedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
    Dim openimsribbon As RibbonOpenIMS

    Dim WithEvents buttonMailToDMS As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' Each *Allowed flag is set in MakeButtons from a phrase in ServerSettings. It becomes the
    ''' Visible value of the matching toolbar or context-menu button.
    ''' </summary>
    Dim buttonMailToDMSAllowed As Boolean = False
    Dim WithEvents buttonMailToDMSIn As Microsoft.Office.Core.CommandBarButton
    Dim buttonMailToDMSInAllowed As Boolean = False
    Dim WithEvents buttonOverwriteExistingdocument As Microsoft.Office.Core.CommandBarButton
    Dim buttonOverwriteExistingdocumentAllowed As Boolean = False
    Dim WithEvents buttonAttachmentToDMS As Microsoft.Office.Core.CommandBarButton
    Dim buttonAttachmentToDMSAllowed As Boolean = False
    Dim showButtonsInDetailView As Boolean = False
    Dim showAddAttachmentsButton As Boolean = False
    ''' <summary>
    ''' Stays True unless the server sends ignoreimageattachments:no:, since "no" is the only value
    ''' MakeButtons turns into False.
    ''' </summary>
    Friend ignoreImageAttachments As Boolean = True
    Dim excludeImageTypesChecked As Boolean = False
    Friend ignoreStripAttachments As Boolean = False
    Friend usePartialCasetree As Boolean = False
    Dim processAttachments As Boolean = False
    Friend retainSetCategory As Boolean = False
    Dim disableLinkedFolders As Boolean = False
    Dim disableEventsBecauseNoPanel As Boolean = False
    Friend forceHTMLBody As Boolean = False
    ''' <summary>
    ''' Overwritten by the delaytimetreeexpandenode setting. A non-numeric value makes CInt throw in
    ''' MakeButtons, and that exception reaches the message box in Application_Startup.
    ''' </summary>
    Friend delayTimeTreeExpandeNode As Int32 = 1000
    ''' <summary>
    ''' Set from the panel setting and compared below against "none", "advanced", "contact" and
    ''' "advancedinv". With "none", no pane is built and folder switches leave the pane alone.
    ''' </summary>
    Dim panelToShow As String = "none"
    Friend outlookallowsubtrees As Boolean = False
    Friend disableOutlookLogging As Boolean = False
    Dim ignoreServerCertificate As Boolean = False
    Friend useSlowContactPanel As Boolean = False
    Friend noSiteOnDoubleclick As Boolean = False
    Dim skipEmailsWithoutAttachments As Boolean = False
    Dim StorePanelWidth As Boolean = False
    Dim ShowToggleOpenIMSPanel As Boolean = False
    Dim ShowSelectAll As Boolean = False
    Friend AddCodeToSubject As Boolean = False
    WithEvents inspButtonMailToDMS As Microsoft.Office.Core.CommandBarButton
    WithEvents inspButtonAttachmentToDMS As Microsoft.Office.Core.CommandBarButton
    WithEvents inspButtonAddAttachments As Microsoft.Office.Core.CommandBarButton
    WithEvents inspButtonOverwriteExistingDocument As Microsoft.Office.Core.CommandBarButton
    WithEvents inspButtonMailToDMSIn As Microsoft.Office.Core.CommandBarButton
    Dim addtowidth As Int32 = 0
    Dim addtoheight As Int32 = 0
    Friend sleepaftercopy As Int32 = 0
    Friend protocoltouse As String = "http://"

    ''' <summary>
    ''' lastentry holds the EntryID of the item last passed to loadContact.
    ''' getActiveItemAndLoadContact compares against it to avoid reloading the same item.
    ''' </summary>
    Dim lastcontact As String = ""
    Dim lastentry As String = ""
    ''' <summary>
    ''' isconnected gates ConnectionCheck before any request is made. connected records the outcome
    ''' of the last LLConnectionCheck and is what application_ItemSend tests first.
    ''' </summary>
    Dim isconnected As Boolean = True
    Dim connected As Boolean = False

    Friend toolkit As OpenIMSToolkit

    Dim WithEvents ActiveExplorerCBars As Microsoft.Office.Core.CommandBars
    Dim commandbar As Microsoft.Office.Core.CommandBar
    Dim WithEvents ContextButton As Microsoft.Office.Core.CommandBarButton
    Dim ContextButtonAllowed As Boolean = False
    Dim WithEvents ContextButtonDirect As Microsoft.Office.Core.CommandBarButton
    Dim ContextButtonDirectAllowed As Boolean = False
    Dim WithEvents ContextButtonAttachment As Microsoft.Office.Core.CommandBarButton
    Dim ContextButtonAttachmentAllowed As Boolean = False

    Dim WithEvents currentSelection As Microsoft.Office.Interop.Outlook.Selection
    ''' <summary>
    ''' Raw reply to outlook_get_clientbuttons. MakeButtons scans it for phrases, and SettingValue
    ''' reads name:value: tokens from it.
    ''' </summary>
    Friend ServerSettings As String = ""
    Dim SentEmailToSpecifiedFolder As Boolean = False
    Friend ProcessSentItemsWhenSubjectContains As String = ""
    Friend ProcessSentItemsRequiredFields As String = ""
    Friend ProcessPlaceByMetadataRequiredFields As String = ""
    Dim allowUploads As Boolean = True
    Friend Log As New AddinLog
    ''' <summary>
    ''' Body texts of instruction mails already started in this session. A later mail with the same
    ''' body is deleted instead of being run again.
    ''' </summary>
    Friend processedLinks As New ArrayList
    Dim LoadExtraMetaFields As Boolean = False
    Friend LoadMetaFieldsSentItems As Boolean = False
    Dim LoadMetaFieldsPlaceBy As Boolean = False
    Friend AttachmentsCheckedByDefault As Boolean = False
    Dim CaseSearchUtf As Boolean = False
    Dim LoadCategories As Boolean = True

#Region "Trap new inspector"

    ''' <summary>
    ''' Every window that opens passes here once. An instruction mail is either started as a
    ''' background job or, if its body was seen before, deleted. An ordinary mail gets the inspector
    ''' command bar and ribbon buttons. A document item is kept in doc.
    ''' </summary>
    Private Sub colInspectors_NewInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles colInspectors.NewInspector
        Log.WriteToLogExtra("Start colInspectors_NewInspector")
        ' A value of "yes" in toolkit.strDisableNewInspector turns all of this off, including the
        ' instruction-file handling.
        If Not toolkit.strDisableNewInspector.Equals("yes") Then
            Dim objCurrentItem As Object = Inspector.CurrentItem
            ' objCurrentItem is typed Object, so MessageClass, To, Body and the other members are
            ' resolved at run time for whatever item type the window holds.
            Log.WriteToLog("Opened object (" + objCurrentItem.MessageClass + ")")
            If objCurrentItem.MessageClass = "IPM.Note" Then
                If objCurrentItem.To = "OpenIMSInstructionFile" Then
                    Dim str As String = objCurrentItem.Body
                    Log.WriteToLog("colInspectors_NewInspector processedLinks.Contains(str): " + processedLinks.Contains(str).ToString)
                    ' For a repeat, the subject is set to the marker cleanUpRecycleBin looks for,
                    ' and the item is saved before delete() moves it to Deleted Items, so the
                    ' marker is stored with it.
                    If processedLinks.Contains(str) Then
                        objCurrentItem.Subject = "to be deleted"
                        objCurrentItem.close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                        objCurrentItem.delete()
                        objCurrentItem = Nothing
                        cleanUpRecycleBin()
                        Log.WriteToLog("colInspectors_NewInspector ignored and closed object")
                    Else
                        ' The body is recorded before the job starts, so a second window carrying
                        ' the same body is treated as a repeat even while the first job is still
                        ' running.
                        processedLinks.Add(str)
                        Dim ti As New Instructions
                        Log.WriteToLog("colInspectors_NewInspector OpenIMSInstructionFile found: " + str.Trim)
                        Try
                            ' The item's own subject and body are overwritten, so the open window
                            ' tells the user a job is running.
                            objCurrentItem.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                            objCurrentItem.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                            ' ti.init is evaluated here, on the calling thread, and only its
                            ' result is handed to startThread. Anything init does with objCurrentItem
                            ' therefore happens before the worker starts.
                            toolkit.startThread(ti.init(str, toolkit, objCurrentItem))
                            Log.WriteToLog("colInspectors_NewInspector thread added")
                        Catch ex As Exception
                            Log.WriteToLog("Exception #03 " + ex.Message + vbCrLf + ex.StackTrace)
                        End Try
                        ' Binding the instruction item to mail makes mail_Open cancel any further
                        ' opening of it.
                        mail = objCurrentItem
                    End If
                Else
                    ' DoMakeButtonsInspector adds the command bar to this window; the ribbon
                    ' buttons are switched separately just below.
                    DoMakeButtonsInspector(Inspector)
                    ' The mail window's ribbon shows the buttons of its view: "detail" when reading, "edit" when writing.
                    openimsribbon.ToggleButtons(If(objCurrentItem.Sent, "detail", "edit"))
                    ' Each ReleaseComObject returns the wrapper's remaining count. The AndAlso
                    ' chain releases up to three times and stops as soon as the count reaches 0,
                    ' so no .NET reference keeps the item alive after its window closes.
                    If System.Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem) > 0 AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem) > 0 Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem)
                    End If
                    ' Waits for finalizers of the released wrappers before the handler returns.
                    GC.WaitForPendingFinalizers()
                End If
                doc = Nothing
            ElseIf Left(objCurrentItem.MessageClass.ToString, 12) = "IPM.Document" Then
                mail = Nothing
                doc = objCurrentItem
            Else
                mail = Nothing
                doc = Nothing
            End If
            ' By this point objCurrentItem may be Nothing or a released wrapper, and then reading
            ' MessageClass throws. The catch logs the plain text so the handler still finishes.
            Try
                Log.WriteToLog("Closed object (" + objCurrentItem.MessageClass + ")")
            Catch ex As Exception
                Log.WriteToLog("Closed object")
            End Try
        End If
        Log.WriteToLogExtra("Stop colInspectors_NewInspector")
    End Sub
#End Region

    ''' <summary>
    ''' The width is written under CustomWidthOpenIMSPanel only when storepanelwidth was in the
    ''' settings. TogglePanelOUD reads that value back.
    ''' </summary>
    Private Sub Application_Quit() Handles Application.Quit
        Log.WriteToLog("Plugin has quit")
        If StorePanelWidth Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", taskpane.Width.ToString, Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when isconnected holds, toolkit.CheckSettings passes and LLConnectionCheck
    ''' reaches the server. It runs before every button action, at startup and on send, so each of
    ''' these costs up to three request calls.
    ''' </summary>
    Function ConnectionCheck() As Boolean
        Log.WriteToLog("Begin ConnectionCheck")
        Dim t As Boolean = False 'Is de verbinding okay?
        If Not isconnected Then
            Log.WriteToLog("ConnectionCheck returned false")
            Return False
        End If
        If toolkit.CheckSettings() Then
            If LLConnectionCheck() Then
                t = True
            End If
        End If
        If t Then
            Log.WriteToLog("ConnectionCheck returned true")
            Return True
        End If
        Log.WriteToLog("ConnectionCheck returned false")
        Return False
    End Function

    ''' <summary>
    ''' Success means the reply contains "ok" anywhere. Example: a first reply of "" switches
    ''' protocoltouse to https and probes again with postDataSingleTry. If that reply contains "ok",
    ''' one more call through postData must also contain it, and only then does connected become
    ''' True.
    ''' </summary>
    Function LLConnectionCheck() As Boolean
        Log.WriteToLog("Begin LLConnectionCheck")
        Dim r As String = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        If InStr(r, "ok") = 0 Then
            protocoltouse = "https://"
            r = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        End If
        If InStr(r, "ok") = 0 Then
            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        End If
        r = toolkit.postData("command=outlook_get_clientbuttons", "")
        If InStr(r, "ok") = 0 Then
            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        End If
        Log.WriteToLog("LLConnectionCheck returned true")
        connected = True
        Return True
    End Function

    ''' <summary>
    ''' Runs alongside explorer_SelectionChange, since both handle the same event. Reading
    ''' Selection(1).Subject first means an empty selection, or an item without a Subject, throws
    ''' into the outer catch. The contact panel is therefore refreshed only for a real item, only in
    ''' the three listed panel modes, and only while PanelCenterSpec is visible.
    ''' </summary>
    Sub explorer_SelectionChangeEvent() Handles explorer.SelectionChange
        Log.WriteToLogExtra("Start explorer_SelectionChangeEvent")
        Try
            Dim s As String = Application.ActiveExplorer.Selection(1).Subject
            If panelToShow = "advanced" Or panelToShow = "contact" Or panelToShow = "advancedinv" Then
                If controlOpenIMSAdvanced.PanelCenterSpec.Visible Then
                    Try
                        getActiveItemAndLoadContact()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop explorer_SelectionChangeEvent")
    End Sub

    ''' <summary>
    ''' Sender name and address are read through a Redemption SafeMailItem that wraps the selected
    ''' item, and any failure leaves the remaining values blank. Example: selecting item A loads A;
    ''' selecting A again loads nothing. A read that fails before EntryID loads whatever was read
    ''' with entry "", and later failures then match lastentry "" and load nothing.
    ''' </summary>
    Sub getActiveItemAndLoadContact()
        Log.WriteToLogExtra("Start getActiveItemAndLoadContact")
        Dim subject As String = ""
        Dim Name As String = ""
        Dim entry As String = ""
        Dim Address As String = ""
        Try
            Dim aItem As Object = Application.ActiveExplorer.Selection(1)
            Dim SelectedMail As Redemption.SafeMailItem = CreateObject("Redemption.SafeMailItem")
            SelectedMail.Item = aItem
            subject = aItem.Subject
            Name = SelectedMail.Sender.Name
            Address = SelectedMail.Sender.Address
            entry = aItem.EntryID
        Catch ex As Exception
        End Try
        If Not entry = lastentry Then
            controlOpenIMSAdvanced.loadContact(subject, Name, Address)
            lastcontact = Name
            lastentry = entry
        End If
        Log.WriteToLogExtra("Stop getActiveItemAndLoadContact")
    End Sub

    ''' <summary>
    ''' Startup takes one of two paths. Without an explorer, Outlook was started to show a single
    ''' item, so only the instruction-mail check runs, with no connection check, buttons or pane.
    ''' With an explorer, a failed ConnectionCheck exits before MakeButtons, and then no events are
    ''' hooked for the session.
    ''' </summary>
    Private Sub Application_Startup() Handles Me.Startup
        Log.WriteToLogExtra("Start Application_Startup")
        Log.WriteToLog("Plugin has started")

        Try

            ' toolkit is created first because every server request and every ML caption in this
            ' class goes through it.
            toolkit = New OpenIMSToolkit(Me)

            folders = Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Folders

            If Application.ActiveExplorer Is Nothing Then
                Log.WriteToLog("Application_Startup: Application.ActiveExplorer Is Nothing")
                ' A placeholder value. When there is no inspector, the catch leaves msgclass as
                ' "", and the code falls through to the final else.
                Dim objCurrentItem = New Object
                Dim msgclass = ""
                Try
                    objCurrentItem = Application.ActiveInspector.CurrentItem
                    msgclass = objCurrentItem.MessageClass
                Catch ex As Exception
                    Log.WriteToLog("Error while starting plugin without quit: " + ex.Message)
                End Try
                If msgclass = "IPM.Note" Then
                    ' The same instruction-mail handling as in colInspectors_NewInspector, applied
                    ' to the window that started Outlook.
                    If objCurrentItem.To = "OpenIMSInstructionFile" Then
                        Dim str As String = objCurrentItem.Body
                        Log.WriteToLog("Application_Startup processedLinks.Contains(str): " + processedLinks.Contains(str).ToString())
                        If processedLinks.Contains(str) Then
                            objCurrentItem.Subject = "to be deleted"
                            objCurrentItem.close(Outlook.OlInspectorClose.olSave)
                            objCurrentItem.delete()
                            objCurrentItem = Nothing
                            cleanUpRecycleBin()
                            Log.WriteToLog("Application_Startup ignored and closed object")
                        Else
                            processedLinks.Add(str)
                            Dim inst As Instructions
                            inst = New Instructions
                            Log.WriteToLog("Application_Startup OpenIMSInstructionFile found: " + str.Trim())
                            Try
                                objCurrentItem.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                                objCurrentItem.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                                Dim thread = inst.init(str, toolkit, objCurrentItem)
                                toolkit.startThread(thread)
                                mail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile thread added")
                            Catch ex As Exception
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile Exception: " + ex.Message + ex.StackTrace)
                            End Try
                            mail = CType(objCurrentItem, Outlook.MailItem)

                        End If
                    Else
                        mail = Nothing
                    End If
                    doc = Nothing
                Else
                    mail = Nothing
                    doc = Nothing
                End If
                ' This path hooks no events, so windows opened later in this session are not
                ' passed to colInspectors_NewInspector.
                objCurrentItem = Nothing
            Else
                If Not ConnectionCheck() Then
                    Exit Sub
                End If
                MakeButtons()
                ' For "contact" and "advancedinv", the selection's contact is loaded and the pane
                ' is always added. For any other value, LoadData runs first. The pane is then
                ' added when there is data, and always for "advanced". For example, another value
                ' with no data leaves taskpane as Nothing.
                If panelToShow <> "none" Then
                    controlOpenIMSAdvanced = New UserControlOpenIMSAdvanced(toolkit, Me, panelToShow)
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
            ' Any startup failure is logged and shown. An open inspector is then closed without
            ' saving, which covers the case where Outlook was started for a single item.
            Log.WriteToLog("Error while starting plugin: " + ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "OpenIMS Outlook integratie")
            If Application.ActiveInspector IsNot Nothing Then Application.ActiveInspector.close(Outlook.OlInspectorClose.olDiscard)
        End Try
        Log.WriteToLogExtra("Stop Application_Startup")
    End Sub

#Region "Ribbon"

    ''' <summary>
    ''' The ribbon object is requested before Startup runs, so openimsribbon already exists when
    ''' colInspectors_NewInspector calls ToggleButtons.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Log.WriteToLogExtra("Start CreateRibbonExtensibilityObject")
        openimsribbon = New RibbonOpenIMS(Me)
        Log.WriteToLogExtra("Stop CreateRibbonExtensibilityObject")
        Return openimsribbon
    End Function

#End Region

#Region "Toolbarhandling"

    ''' <summary>
    ''' Reads the server settings (tokens: a phrase, or "name:value:") into the flags, makes the main
    ''' window's command bar and hooks the explorer, inspector and command bar events.
    ''' </summary>
    Sub MakeButtons()
        Log.WriteToLogExtra("Start MakeButtons")
        Try
            ' If the request throws, ServerSettings keeps its previous value ("" at first). Every
            ' phrase test below then reads as off, while the SettingValue-based fields keep their
            ' defaults or become True where "no" is the only off value.
            ServerSettings = toolkit.postData("command=outlook_get_clientbuttons", "")
        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.MakeButtons")
        End Try
        Log.WriteToLog("Serversettings in ThisAddIn.MakeButtons: " & ServerSettings)
        ' Each flag is a plain substring test over the whole reply, so a phrase counts wherever it
        ' appears, even inside another token. The folder-button test accepts two spellings of the
        ' phrase.
        buttonMailToDMSAllowed = InStr(ServerSettings, "E-mails to DMS clipboard") <> 0
        buttonMailToDMSInAllowed = InStr(ServerSettings, "E-mails to speficied folder") <> 0 Or InStr(ServerSettings, "E-mails to specified folder") <> 0
        buttonAttachmentToDMSAllowed = InStr(ServerSettings, "Attachments to DMS clipboard") <> 0
        buttonOverwriteExistingdocumentAllowed = InStr(ServerSettings, "Overwrite existing document") <> 0
        ContextButtonAllowed = buttonMailToDMSAllowed
        ContextButtonDirectAllowed = buttonMailToDMSInAllowed
        ContextButtonAttachmentAllowed = buttonAttachmentToDMSAllowed
        showButtonsInDetailView = InStr(ServerSettings, "showbuttonsindetailview") <> 0
        showAddAttachmentsButton = InStr(ServerSettings, "showaddattachmentsbutton") <> 0
        disableOutlookLogging = InStr(ServerSettings, "disableOutlookLogging") <> 0
        StorePanelWidth = InStr(ServerSettings, "storepanelwidth") <> 0
        SentEmailToSpecifiedFolder = InStr(ServerSettings, "sentemailtospecifiedfolder") <> 0
        ' Example: ignoreimageattachments:no: gives False, while a missing token or any other
        ' value gives True. loadcategories works the same way.
        ignoreImageAttachments = SettingValue("ignoreimageattachments") <> "no"
        ignoreStripAttachments = InStr(ServerSettings, "ignorestripattachments") <> 0
        usePartialCasetree = InStr(ServerSettings, "usepartialcasetree") <> 0
        outlookallowsubtrees = InStr(ServerSettings, "outlookallowsubtrees") <> 0
        useSlowContactPanel = InStr(ServerSettings, "useslowcontactpanel") <> 0
        noSiteOnDoubleclick = InStr(ServerSettings, "nositeondoubleclick") <> 0
        retainSetCategory = InStr(ServerSettings, "retainsetcategory") <> 0
        forceHTMLBody = InStr(ServerSettings, "forcehtmlbody") <> 0
        AddCodeToSubject = InStr(ServerSettings, "addcodetosubject") <> 0
        disableLinkedFolders = InStr(ServerSettings, "disablelinkedfolders") <> 0
        LoadExtraMetaFields = InStr(ServerSettings, "loadextrametafields") <> 0
        LoadMetaFieldsPlaceBy = InStr(ServerSettings, "loadmetafieldsplaceby") <> 0
        LoadCategories = SettingValue("loadcategories") <> "no"
        AttachmentsCheckedByDefault = InStr(ServerSettings, "attachmentscheckedbydefault") <> 0
        ProcessSentItemsRequiredFields = SettingValue("sentitemsrequiredfields")
        ProcessPlaceByMetadataRequiredFields = SettingValue("placebymetadatarequiredfields")
        ' Each optional value is looked up once to test and again to use. An empty or missing
        ' value leaves the field's declared default.
        If SettingValue("panel") <> "" Then panelToShow = SettingValue("panel")
        If SettingValue("delaytimetreeexpandenode") <> "" Then delayTimeTreeExpandeNode = CInt(SettingValue("delaytimetreeexpandenode"))
        If SettingValue("sleepaftercopy") <> "" Then sleepaftercopy = CInt(SettingValue("sleepaftercopy"))
        ' The phrase itself ends in a colon, so SettingValue, given the name without that colon,
        ' reads the text up to the next colon. Finding the phrase also turns on loading of the
        ' sent-item metadata fields.
        If InStr(ServerSettings, "Process sent items when subject contains:") <> 0 Then
            ProcessSentItemsWhenSubjectContains = SettingValue("Process sent items when subject contains")
            LoadMetaFieldsSentItems = True
        End If

        ' Events are hooked only here, after every flag is set. From now on SelectionChange,
        ' FolderSwitch, BeforeItemPaste and NewInspector reach this class.
        explorer = Application.ActiveExplorer
        colInspectors = Application.Inspectors
        ActiveExplorerCBars = explorer.CommandBars
        ' The arguments are name, position, MenuBar:=False and Temporary:=True, giving a top bar
        ' that Office does not keep between sessions. ThisAddIn_Shutdown also deletes it.
        commandbar = ActiveExplorerCBars.Add("OpenIMS", MsoBarPosition.msoBarTop, False, True)
        commandbar.Visible = True
        buttonMailToDMS = AddBarButton(commandbar, "MailToDMS", toolkit.ML("Plaats e-mail in DMS", "Copy e-mail to DMS"), buttonMailToDMSAllowed, False)
        buttonMailToDMSIn = AddBarButton(commandbar, "MailToDMSIn", toolkit.ML("Plaats e-mail in DMS folder", "Copy e-mail to DMS folder"), buttonMailToDMSInAllowed, False)
        buttonAttachmentToDMS = AddBarButton(commandbar, "AttachmentToDMS", toolkit.ML("Plaats bijlagen in DMS", "Copy attachments to DMS"), buttonAttachmentToDMSAllowed, False)
        buttonOverwriteExistingdocument = AddBarButton(commandbar, "OverwriteExistingDocument", toolkit.ML("Plaats nieuwe versie", "Save new version"), buttonOverwriteExistingdocumentAllowed, False)
        ' Runs last, so a disableOutlookLogging setting also clears the log lines this method has
        ' already written.
        CheckLogging()
        Log.WriteToLogExtra("Stop MakeButtons")
    End Sub

    ''' <summary>
    ''' The value of a "name:value:" token in ServerSettings; "" when the token is missing.
    ''' </summary>
    Function SettingValue(ByVal name As String) As String
        ' InStr finds the first "name:" anywhere, including where it ends a longer name. Example:
        ' ServerSettings "panel:advanced:sleepaftercopy:500:" gives "advanced" for panel and "500"
        ' for sleepaftercopy.
        Dim i As Integer = InStr(ServerSettings, name & ":")
        If i = 0 Then Return ""
        Dim value As String = Mid(ServerSettings, i + Len(name) + 1)
        ' Appending ":" lets a final value without a trailing colon run to the end of the string.
        Return Mid(value, 1, InStr(value & ":", ":") - 1)
    End Function

    ''' <summary>
    ''' The buttons of an opened mail: shown with showbuttonsindetailview, each as the server allows.
    ''' All five are made, since ButtonClick reads their tags in this order.
    ''' </summary>
    Private Sub DoMakeButtonsInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector)
        Log.WriteToLogExtra("Start DoMakeButtonsInspector")
        ' Each inspector gets its own bar, and the insp* fields are overwritten every time. They
        ' refer to the last opened window's buttons, which carry the same tags in every window.
        Dim bar As Microsoft.Office.Core.CommandBar = Inspector.CommandBars.Add("OpenIMS", MsoBarPosition.msoBarTop, False, True)
        bar.Visible = showButtonsInDetailView
        inspButtonMailToDMS = AddBarButton(bar, "inspMailToDMS", toolkit.ML("Plaats e-mail in DMS", "Copy e-mail to DMS"), buttonMailToDMSAllowed, True)
        inspButtonAttachmentToDMS = AddBarButton(bar, "inspAttachmentToDMS", toolkit.ML("Plaats bijlagen in DMS", "Copy attachments to DMS"), buttonAttachmentToDMSAllowed, True)
        inspButtonOverwriteExistingDocument = AddBarButton(bar, "inspOverwriteExistingDocument", toolkit.ML("Plaats nieuwe versie", "Save new version"), buttonOverwriteExistingdocumentAllowed, True)
        inspButtonMailToDMSIn = AddBarButton(bar, "inspMailToDMSIn", toolkit.ML("Plaats e-mail in DMS folder", "Copy e-mail to DMS folder"), buttonMailToDMSInAllowed, True)
        inspButtonAddAttachments = AddBarButton(bar, "inspAddAttachments", toolkit.ML("Haal attachment uit DMS folder", "Get attachment from DMS folder"), showAddAttachmentsButton, True)
        Log.WriteToLogExtra("Stop DoMakeButtonsInspector")
    End Sub

    ''' <summary>
    ''' Every button gets the tag ButtonClick matches on, the icon from getImage, and a Click
    ''' handler chosen by the inspector argument. Buttons the server does not allow are created
    ''' hidden rather than left out.
    ''' </summary>
    Private Function AddBarButton(ByVal bar As Microsoft.Office.Core.CommandBar, ByVal tag As String, ByVal caption As String, ByVal visible As Boolean, ByVal inspector As Boolean) As Microsoft.Office.Core.CommandBarButton
        Dim button As Microsoft.Office.Core.CommandBarButton = bar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
        button.Tag = tag
        button.Caption = caption
        button.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
        button.Picture = getImage()
        button.Visible = visible
        If inspector Then AddHandler button.Click, AddressOf InspectorButtonClick Else AddHandler button.Click, AddressOf ButtonClick
        Return button
    End Function

    ''' <summary>
    ''' ButtonClick acts on ActiveExplorer.Selection, so the opened item is first made the only
    ''' selected item. If that step fails, ButtonClick acts on whatever is selected in the main
    ''' window.
    ''' </summary>
    Private Sub InspectorButtonClick(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")
        Try
            Application.ActiveExplorer.ClearSelection()
            Application.ActiveExplorer.AddToSelection(Application.ActiveInspector.CurrentItem)
        Catch ex As Exception
        End Try
        ButtonClick(ctrl, Cancel)
        Log.WriteToLogExtra("Stop InspectorButtonClick")
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked button's tag, comparing it with both the main-bar and the
    ''' inspector-bar button of each action. The number passed to toDMS.getThread selects the job: 2
    ''' for whole mails, 1 for attachments. The work runs on the toolkit's thread, and nothing
    ''' happens when ConnectionCheck fails.
    ''' </summary>
    Private Sub ButtonClick(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")
        If ConnectionCheck() Then
            Dim TagMailToDMS As String = ""
            Dim TagAttachmentToDMS As String = ""
            Dim TagOverwriteExistingDocument As String = ""
            Dim TagMailToDMSIn As String = ""
            Dim TagAddAttachments As String = ""
            ' Until the first inspector is opened these fields are Nothing, and the tags stay "".
            ' No button carries an empty tag, so those comparisons then fail.
            Try
                TagMailToDMS = inspButtonMailToDMS.Tag
                TagAttachmentToDMS = inspButtonAttachmentToDMS.Tag
                TagOverwriteExistingDocument = inspButtonOverwriteExistingDocument.Tag
                TagMailToDMSIn = inspButtonMailToDMSIn.Tag
                TagAddAttachments = inspButtonAddAttachments.Tag
            Catch ex As Exception
                'hier wordt gevangen als de inspectorbuttons niet bestaan
                Log.WriteToLog("Inspectorbuttons not defined yet")
            End Try
            Log.WriteToLog("Button with tag " + ctrl.Tag + " was clicked in ThisAddIn.ButtonClick")
            If ctrl.Tag = buttonMailToDMS.Tag Or ctrl.Tag = TagMailToDMS Then
                'Mail to DMS completely
                Try
                    Dim tdms As New toDMS
                    ' Errors while building or starting the job end in the empty catch, and the
                    ' user is shown nothing.
                    toolkit.startThread(tdms.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
                Catch ex As Exception
                End Try
            ElseIf ctrl.Tag = buttonAttachmentToDMS.Tag Or ctrl.Tag = TagAttachmentToDMS Then
                'attachment to DMS
                Try
                    Dim tdms As New toDMS
                    toolkit.startThread(tdms.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
                Catch ex As Exception
                End Try
            ElseIf ctrl.Tag = buttonOverwriteExistingdocument.Tag Or ctrl.Tag = TagOverwriteExistingDocument Then
                'Overwrite existing document
                'Open the dialog
                Try
                    ' The user picks either an attachment or a whole email in AttachmentSelect,
                    ' then a target in IntelligentLocation. A chosen file (retfile) takes
                    ' precedence over a folder (retfolder). getThread receives the item, the
                    ' folder and the file, with "" for whichever was not chosen. When both are
                    ' empty, nothing is uploaded.
                    Dim AttachmentSelectWindow As AttachmentSelect = New AttachmentSelect(toolkit)
                    Dim SelectedItems As Microsoft.Office.Interop.Outlook.Selection = Application.ActiveExplorer.Selection
                    AttachmentSelectWindow.setEmails(SelectedItems)
                    AttachmentSelectWindow.ShowDialog()
                    'Se what return values we have
                    If Not AttachmentSelectWindow.resultattachment Is Nothing Then
                        Dim SelectAttachment As Microsoft.Office.Interop.Outlook.Attachment
                        SelectAttachment = AttachmentSelectWindow.resultattachment
                        'Open IntelligentLocation
                        Dim IntelligentLocationWindow As IntelligentLocation
                        IntelligentLocationWindow = New IntelligentLocation(toolkit, SelectAttachment, Me)
                        IntelligentLocationWindow.ShowDialog()
                        'To DMS
                        If Not IntelligentLocationWindow.retfile = Nothing Then
                            'attchment in file
                            Dim ttd As New toDMS
                            toolkit.startThread(ttd.getThread(AttachmentSelectWindow.resultattachment, "", IntelligentLocationWindow.retfile, toolkit))
                        ElseIf Not IntelligentLocationWindow.retfolder = Nothing Then
                            'attachment in folder
                            Dim ttd As New toDMS
                            toolkit.startThread(ttd.getThread(AttachmentSelectWindow.resultattachment, IntelligentLocationWindow.retfolder, "", toolkit))
                        Else
                            'canceled
                        End If
                    ElseIf Not AttachmentSelectWindow.resultemail Is Nothing Then
                        'Open IntelligentLocation
                        Dim IntelligentLocationWindow As IntelligentLocation
                        IntelligentLocationWindow = New IntelligentLocation(toolkit, AttachmentSelectWindow.resultemail, Me)
                        IntelligentLocationWindow.ShowDialog()
                        'To DMS
                        If Not IntelligentLocationWindow.retfile = Nothing Then
                            'attchment in file
                            Dim ttd As New toDMS
                            toolkit.startThread(ttd.getThread(AttachmentSelectWindow.resultemail, "", IntelligentLocationWindow.retfile, toolkit))
                        ElseIf Not IntelligentLocationWindow.retfolder = Nothing Then
                            'attachment in folder
                            Dim ttd As New toDMS
                            toolkit.startThread(ttd.getThread(AttachmentSelectWindow.resultemail, IntelligentLocationWindow.retfolder, "", toolkit))
                        Else
                            'canceled
                        End If
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message + ex.StackTrace)
                End Try
            ElseIf ctrl.Tag = buttonMailToDMSIn.Tag Or ctrl.Tag = TagMailToDMSIn Then
                ' A failure in updateRecentFolders2 is shown and then rethrown to the outer catch,
                ' which closes the form without ever showing it. Show comes before setSelection.
                Dim destfolderform As DestinationFolder = toolkit.getDestFolder
                destfolderform.addin = Me
                Try
                    Try
                        destfolderform.updateRecentFolders2()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        Throw ex
                    End Try
                    destfolderform.Show()
                    destfolderform.setSelection(Application.ActiveExplorer.Selection)
                Catch ex As Exception
                    destfolderform.Close()
                End Try
            ElseIf ctrl.Tag = TagAddAttachments Then
                'Mail to DMS completely
                Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 1")
                ' Only the inspector bar has this action, so the match above is against its tag
                ' alone.
                Try
                    Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 2")
                    Dim AddAttachments As AddAttachments = toolkit.getAddAttach
                    Try
                        Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 3")
                        AddAttachments.Show()
                        Log.WriteToLog("ThisAddIn.ButtonClick after AddAttachments 1")
                    Catch ex As Exception
                        Log.WriteToLog("Exception showing AddAttchments")
                    End Try
                Catch ex As Exception
                    Log.WriteToLog("Exception initializing AddAttachments")
                End Try
                Log.WriteToLog("ThisAddIn.ButtonClick after AddAttachments 2")
            End If
            Log.WriteToLogExtra("Stop InspectorButtonClick")
        End If
    End Sub

    ' simply eliminate the item open event.
    Private Sub mail_Open(ByRef Cancel As Boolean) Handles mail.Open
        ' Fires for the item last bound to mail; setting Cancel stops Outlook from opening it.
        Log.WriteToLogExtra("mail_Open called")
        Cancel = True
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Log.WriteToLog("ThisAddin.ThisAddin_Shutdown was called")
        ' Looks up the bar by the name given in MakeButtons and deletes it from the active
        ' explorer.
        Dim bar As Microsoft.Office.Core.CommandBar = Application.ActiveExplorer.CommandBars(commandbar.Name)
        bar.Delete()
    End Sub

    ''' <summary>
    ''' Hold the context-menu buttons found or made by AddContextButton. They are Nothing until
    ''' first made, which is why hiding them is wrapped in Try.
    ''' </summary>
    Dim ControlDirect As Microsoft.Office.Core.CommandBarControl
    Dim Control As Microsoft.Office.Core.CommandBarControl
    Dim ControlAttachment As Microsoft.Office.Core.CommandBarControl
    ''' <summary>
    ''' While IgnoreCommandbarsChanges is set, OnUpdate returns at once. ChangingBar sets it during
    ''' menu edits and keeps the earlier value and the bar's customize protection in the two fields
    ''' below so it can restore them.
    ''' </summary>
    Dim IgnoreCommandbarsChanges As Boolean
    Dim PreviousIgnoreCommandbarsChanges As Boolean
    Dim CommandbarProtection As Boolean

    ''' <summary>
    ''' Office raises OnUpdate often, among other times when the context menu is about to show. The
    ''' selection is counted twice with toolkit.aantalItems: with False for the two mail buttons and
    ''' with True for the attachment button. A count of zero hides the buttons; a positive count
    ''' makes or refreshes them.
    ''' </summary>
    Private Sub ActiveExplorerCBars_OnUpdate() Handles ActiveExplorerCBars.OnUpdate
        Log.WriteToLogExtra("Start ActiveExplorerCBars_OnUpdate")
        Dim ContextMenu As Microsoft.Office.Core.CommandBar = Nothing
        If Not IgnoreCommandbarsChanges Then
            Try
                ' Item throws when no bar of that name exists. ContextMenu then stays Nothing and
                ' nothing else is done.
                ContextMenu = ActiveExplorerCBars.Item("Context Menu")
            Catch ex As Exception
            End Try
            If Not ContextMenu Is Nothing Then
                Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, False)
                If aantal > 0 Then
                    AddContextButton(ContextMenu, aantal, "email")
                    AddContextButton(ContextMenu, aantal, "emaildirect")
                Else
                    Try
                        ' Control is Nothing until the first button has been created, hence the
                        ' Try. The direct button is made with it.
                        Control.Visible = False
                        ControlDirect.Visible = False
                    Catch ex As Exception
                    End Try
                End If
                Dim aantalatt As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, True)
                If aantalatt > 0 Then
                    AddContextButton(ContextMenu, aantalatt, "attachment")
                Else
                    Try
                        ControlAttachment.Visible = False
                    Catch ex As Exception
                    End Try
                End If
            End If
            Log.WriteToLogExtra("Stop ActiveExplorerCBars_OnUpdate")
        End If
    End Sub

    ''' <summary>
    ''' Each button type is looked up by its tag. A missing button is made between
    ''' ChangingBar(False) and ChangingBar(True), with a singular or plural text chosen by aantal
    ''' and Visible taken from the matching Allowed flag. An existing button only has Priority set,
    ''' so its text keeps the count from when it was made. Example: with two mails selected at
    ''' first, the tooltip reads "Copy the 2 selected e-mails to DMS" and stays so.
    ''' </summary>
    Private Sub AddContextButton(ByVal ContextMenu As Microsoft.Office.Core.CommandBar, ByVal aantal As Integer, ByVal type As String)
        Log.WriteToLogExtra("Start AddContextButton")
        If type = "email" Then
            'First we try to find the current openims context button
            Control = ContextMenu.FindControl(Microsoft.Office.Core.MsoControlType.msoControlButton, , "contextMailToDMS")
            If Control Is Nothing Then
                'The button is not there yet so we are going to add it now.
                'First stop the commandbar from being updated
                ChangingBar(ContextMenu, False)
                'Bug in Office: after this update does not allow controls to be deleted 
                'to prevent all kinds of update related exceptions, we need to delete out own control first if it exist
                Try
                    ContextMenu.FindControl(Microsoft.Office.Core.MsoControlType.msoControlButton, , "contextMailToDMS").Delete()
                Catch ex As Exception
                End Try
                'Add the control ot the commandbar
                Control = ContextMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
                ' BeginGroup draws a separator above the first of this add-in's context buttons.
                Control.BeginGroup = True
                Control.Tag = "contextMailToDMS"
                If (aantal > 1) Then
                    Control.Caption = toolkit.ML("Plaats e-mails in DMS ", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de " & CStr(aantal) & " geselecteerde e-mails in het DMS", "Copy the " & CStr(aantal) & " selected e-mails to DMS")
                Else
                    Control.Caption = toolkit.ML("Plaats e-mail in DMS", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de geselecteerde e-mails in het DMS", "Copy selected e-mails to DMS")
                End If
                Control.Priority = 1
                If ContextButtonAllowed Then
                    Control.Visible = True
                Else
                    Control.Visible = False
                End If
                ChangingBar(ContextMenu, True)

                ' Assigning the WithEvents field connects ContextButton_Click to this control.
                ' ContextButtonDirect and ContextButtonAttachment are connected the same way
                ' below.
                ContextButton = Control 'added to force update
                ContextButton.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButton.Picture = getImage()
            Else
                'the button already exists, in that case we just set the priority to 1
                Control.Priority = 1
            End If
        ElseIf type = "emaildirect" Then
            'First we try to find the current direct email context button
            ControlDirect = ContextMenu.FindControl(Microsoft.Office.Core.MsoControlType.msoControlButton, , "contextMailToDMSIn")
            If ControlDirect Is Nothing Then
                'The button is not there yet so we are going to add it now.
                'First stop the commandbar from being updated
                ChangingBar(ContextMenu, False)
                'Bug in Office: after this update does not allow controls to be deleted 
                'to prevent all kinds of update related exceptions, we need to delete out own control first
                Try
                    ContextMenu.FindControl(Microsoft.Office.Core.MsoControlType.msoControlButton, , "contextMailToDMSIn").Delete()
                Catch ex As Exception
                End Try
                ControlDirect = ContextMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
                ControlDirect.Tag = "contextMailToDMSIn"
                If (aantal > 1) Then
                    ControlDirect.Caption = toolkit.ML("Plaats e-mails rechtstreels in DMS ", "Copy directly e-mail to DMS")
                    ControlDirect.TooltipText = toolkit.ML("Plaats de " & CStr(aantal) & " geselecteerde e-mails rechtstreeks in het DMS", "Copy the " & CStr(aantal) & " selected e-mails directly to DMS")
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

                ContextButtonDirect = ControlDirect 'added to force update
                ContextButtonDirect.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonDirect.Picture = getImage()
            Else
                'the button already exists, in that case we just set the priority to 1
                ControlDirect.Priority = 1
            End If
        ElseIf type = "attachment" Then
            'First we try to find the current openims context button
            ControlAttachment = ContextMenu.FindControl(Microsoft.Office.Core.MsoControlType.msoControlButton, , "contextAttachmentToDMS")
            ' Unlike the other two types, this one does not delete a leftover copy before adding.
            If ControlAttachment Is Nothing Then
                'The button is not there yet so we are going to add it now.
                'First stop the commandbar from being updated
                ChangingBar(ContextMenu, False)
                'Add the control ot the commandbar
                ControlAttachment = ContextMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton)
                ControlAttachment.Tag = "contextAttachmentToDMS"
                If (aantal > 1) Then
                    ControlAttachment.Caption = toolkit.ML("Plaats bijlagen in DMS", "Copy " & CStr(aantal) & " attachments to DMS")
                    ControlAttachment.TooltipText = toolkit.ML("Plaats de " & CStr(aantal) & " geselecteerde e-mails in het DMS", "Copy the " & CStr(aantal) & " selected e-mails to DMS")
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

                ContextButtonAttachment = ControlAttachment 'added to force update
                ContextButtonAttachment.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonAttachment.Picture = getImage()
            Else
                'the button already exists, in that case we just set the priority to 1
                ControlAttachment.Priority = 1
            End If
        End If
        Log.WriteToLogExtra("Stop AddContextButton")
    End Sub

    ''' <summary>
    ''' Must be called in pairs on the same bar: False before editing and True after. Example: with
    ''' customize protection on, False records CommandbarProtection = True and clears
    ''' msoBarNoCustomize, and True ORs it back in. Only one level of saved state is kept, so pairs
    ''' cannot be nested.
    ''' </summary>
    Private Sub ChangingBar(ByVal bar As Microsoft.Office.Core.CommandBar, ByVal Restore As Boolean)
        Log.WriteToLogExtra("Start ChangingBar bool=" + Restore.ToString)
        If Restore Then
            IgnoreCommandbarsChanges = PreviousIgnoreCommandbarsChanges
            If CommandbarProtection Then
                bar.Protection = bar.Protection Or MsoBarProtection.msoBarNoCustomize
            End If
        Else
            PreviousIgnoreCommandbarsChanges = IgnoreCommandbarsChanges
            IgnoreCommandbarsChanges = True
            CommandbarProtection = (bar.Protection And MsoBarProtection.msoBarNoCustomize) <> 0
            ' msoBarNoCustomize is cleared only when it was set, and CommandbarProtection
            ' remembers that it was.
            If CommandbarProtection Then
                bar.Protection = bar.Protection And (Not MsoBarProtection.msoBarNoCustomize)
            End If
        End If
        Log.WriteToLogExtra("Stop ChangingBar")
    End Sub

    ''' <summary>
    ''' Starts the same job as the main-bar mail button: mode 2 over the current selection.
    ''' </summary>
    Private Sub ContextButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButton.Click
        Log.WriteToLogExtra("Start ContextButton_Click")
        Try
            Dim ttd As New toDMS
            toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop ContextButton_Click")
    End Sub

    ''' <summary>
    ''' Routes through ButtonClick with the main-bar folder button, so the tag matches the
    ''' destination-folder branch and the connection is checked there.
    ''' </summary>
    Private Sub ContextButtonDirect_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonDirect.Click
        'if we setup this direct copy feature, we must use the buttonMailToDMSIn button
        MsgBox("direct context button clicked")
        ButtonClick(buttonMailToDMSIn, False)
    End Sub

    ''' <summary>
    ''' Starts the same job as the attachment button: mode 1 over the current selection.
    ''' </summary>
    Private Sub ContextButtonAttachment_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonAttachment.Click
        Log.WriteToLogExtra("Start ContextButtonAttachment_Click")
        Try
            Dim ttd As New toDMS
            toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop ContextButtonAttachment_Click")
    End Sub
#End Region


#Region "Selection handling"

    ''' <summary>
    ''' Runs alongside explorer_SelectionChangeEvent for the same event. A value of "yes" in
    ''' strLastMinuteItemCheck skips the call to updatebuttonstatus.
    ''' </summary>
    Private Sub explorer_SelectionChange() Handles explorer.SelectionChange
        Log.WriteToLogExtra("Start explorer_SelectionChange")
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then updatebuttonstatus()
        Log.WriteToLogExtra("Stop explorer_SelectionChange")
    End Sub

    ''' <summary>
    ''' Shows the pane in folders whose default item class is mail, unless the user hid it through
    ''' TogglePanel, which stores "no" under OpenIMSPanelVisible. Any other folder class, or an
    ''' error while reading the folder, hides the pane. This method never creates a pane; it only
    ''' shows or hides an existing one.
    ''' </summary>
    Private Sub explorer_FolderSwitch() Handles explorer.FolderSwitch
        Log.WriteToLogExtra("Start explorer_FolderSwitch")
        If Not (panelToShow = "none") Then
            Dim activeExplorer As Outlook.Explorer = Application.ActiveExplorer
            Try
                Dim visible As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", Nothing)
                If activeExplorer.CurrentFolder.DefaultMessageClass = "IPM.Note" Then
                    If Not taskpane Is Nothing Then
                        If (Not taskpane.Visible) And Not visible = "no" Then
                            taskpane.Visible() = True
                        End If
                    End If
                Else
                    If Not taskpane Is Nothing Then
                        If taskpane.Visible = True Then
                            taskpane.Visible = False
                        End If
                    End If
                End If
            Catch ex As Exception
                If Not taskpane Is Nothing Then
                    If taskpane.Visible = True Then
                        taskpane.Visible = False
                    End If
                End If
            End Try
        End If
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then updatebuttonstatus()
        Log.WriteToLogExtra("Stop explorer_FolderSwitch")
    End Sub

    ''' <summary>
    ''' Two paths, chosen by subject. If the subject contains the configured text,
    ''' DestinationOnMetadata is shown for the mail. Otherwise, with sentemailtospecifiedfolder on,
    ''' the user is asked whether to file the mail, and DestinationFolder is shown. cancel is never
    ''' set, so the send always goes ahead. Example: with the text "[case]", "Offer [case]" takes
    ''' the first path and "Offer" the second.
    ''' </summary>
    Private Sub application_ItemSend(ByVal Item As Object, ByRef cancel As Boolean) Handles Application.ItemSend
        Log.WriteToLogExtra("Start application_ItemSend")
        Dim r As Boolean
        Log.WriteToLog("ItemSend event called")
        Try
            Log.WriteToLog("ItemSend event: subject=" & Item.Subject & " ProcessSentItemsWhenSubjectContains=" & ProcessSentItemsWhenSubjectContains)
            ' String.Contains is case-sensitive, and an empty setting turns this path off
            ' entirely.
            If (ProcessSentItemsWhenSubjectContains <> "") And (Item.Subject.Contains(ProcessSentItemsWhenSubjectContains)) Then
                Log.WriteToLog("ItemSend event: subject contains requirement met")
                Dim dd As DestinationOnMetadata
                r = ConnectionCheck()
                If Not r Then Exit Sub
                If Item.MessageClass <> "IPM.Note" Then Exit Sub
                Log.WriteToLog("ItemSend event: start call to popup")
                dd = toolkit.getDestOnMeta
                dd.addin = Me
                dd.setEmail(Item)
                dd.Show()
                Log.WriteToLog("ItemSend event: end call to popup")
            Else
                If (Not toolkit.strDisableNewInspector.Equals("yes")) And SentEmailToSpecifiedFolder Then
                    Dim destfolderform As DestinationFolder
                    Log.WriteToLog("ItemSend event: subject contains requirement NOT met")
                    ' connected reflects the last LLConnectionCheck. When that check failed, no
                    ' request is attempted here.
                    If Not connected Then
                        Exit Sub
                    End If

                    destfolderform = toolkit.getDestFolder
                    r = ConnectionCheck()
                    If Not r Then Exit Sub
                    If Item.MessageClass <> "IPM.Note" Then Exit Sub
                    destfolderform.addin = Me
                    If MsgBox(toolkit.ML("Deze e-mail in het DMS plaatsen?", "Put this e-mail in the DMS?"), MsgBoxStyle.YesNo, toolkit.ML("OpenIMS Outlook registratie", "OpenIMS Outlook registration")) = MsgBoxResult.Yes Then
                        Try
                            Try
                                destfolderform.updateRecentFolders2()
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                Throw ex
                            End Try
                            destfolderform.setEmail(Item)
                            destfolderform.Show()
                        Catch ex As Exception
                            destfolderform.Close()
                        End Try
                        'save email to dms
                    End If
                End If
            End If
        Catch ex As Exception
            Log.WriteToLog("ItemSend event Exception: " + ex.Message)
        End Try
        Log.WriteToLog("ItemSend event End")
        Log.WriteToLogExtra("Stop application_ItemSend")
    End Sub

    Private Sub updatebuttonstatus()
    End Sub

    ''' <summary>
    ''' Enables the three mail buttons when the selection counts mails and the attachment button
    ''' when it counts attachments, in both cases only while allowUploads holds.
    ''' </summary>
    Private Sub updatebuttonstatus_Uitgezet()
        Log.WriteToLogExtra("Start updatebuttonstatus")
        If toolkit.aantalItems(Application.ActiveExplorer.Selection, False) > 0 And allowUploads Then
            buttonMailToDMS.Enabled = True
            buttonMailToDMSIn.Enabled = True
            buttonOverwriteExistingdocument.Enabled = True
        Else
            buttonMailToDMSIn.Enabled = False
            buttonMailToDMS.Enabled = False
            buttonOverwriteExistingdocument.Enabled = False
        End If
        If toolkit.aantalItems(Application.ActiveExplorer.Selection, True) > 0 And allowUploads Then
            buttonAttachmentToDMS.Enabled = True
        Else
            buttonAttachmentToDMS.Enabled = False
        End If
        Log.WriteToLogExtra("Stop updatebuttonstatus")
    End Sub

    ''' <summary>
    ''' Sets allowUploads, which updatebuttonstatus_Uitgezet reads. Of the buttons, only the folder
    ''' button is enabled or disabled directly.
    ''' </summary>
    Sub enableButtons(ByVal b As Boolean)
        Log.WriteToLogExtra("Start enableButtons")
        allowUploads = b
        buttonMailToDMSIn.Enabled = b
        Log.WriteToLogExtra("Stop enableButtons")
    End Sub

#End Region

#Region "GetImage"

    ''' <summary>
    ''' The resource icon goes through an ImageList to get an Image, which ConvertImage.Convert
    ''' turns into the IPictureDisp that CommandBarButton.Picture takes. On failure the message is
    ''' shown and Nothing is returned, so the button has no icon.
    ''' </summary>
    Private Function getImage() As stdole.IPictureDisp
        Log.WriteToLogExtra("Start getImage")
        Dim Img As stdole.IPictureDisp = Nothing
        Try
            Dim icoSave As Icon
            icoSave = My.Resources.save_outlook3
            Dim imgList As New ImageList
            imgList.Images.Add(icoSave)
            Img = ConvertImage.Convert(imgList.Images(0))
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Log.WriteToLogExtra("Stop getImage")
        Return Img
    End Function

#End Region


    ''' <summary>
    ''' Records the paste target and re-points folders to its sibling collection, so the
    ''' FolderChange raised by the paste reaches folders_FolderChange.
    ''' </summary>
    Private Sub explorer_BeforeItemPaste(ByRef ClipboardContent As Object, ByVal Target As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef Cancel As Boolean) Handles explorer.BeforeItemPaste
        Log.WriteToLogExtra("Start explorer_BeforeItemPaste")
        folders = Target.Parent.Folders
        currentChangedFolder = Target
        Log.WriteToLogExtra("Stop explorer_BeforeItemPaste")
    End Sub

    Private Sub folders_FolderChange(ByVal Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) Handles folders.FolderChange
        Log.WriteToLogExtra("Start folders_FolderChange")
        Try
            If Not disableLinkedFolders Then
                If currentChangedFolder.EntryID = Folder.EntryID And Left(Folder.WebViewURL, 10) = "openims://" Then
                    Dim td As New toDMS
                    td.folder = Folder
                    td.addin = Me
                    toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 3, toolkit))
                End If
            End If
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop folders_FolderChange")
    End Sub

#Region "OpenIMS-settings ophalen"

    ''' <summary>
    ''' Nothing means not loaded yet. A reply, even "", is cached and reused. If postData throws, r
    ''' stays Nothing and the next call tries again. With LoadExtraMetaFields off, Nothing is
    ''' returned.
    ''' </summary>
    Dim metaFields As String
    Public Function getMetadataFields() As String
        Log.WriteToLogExtra("Start getMetadataFields")
        Dim r As String = metaFields
        If LoadExtraMetaFields And metaFields Is Nothing Then
            'Read the metafields
            Try
                r = toolkit.postData("command=outlook_get_metadata_fields", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getMetadataFields (command=outlook_get_metadata_fields)")
            End Try
            metaFields = r
        End If
        Log.WriteToLogExtra("Stop getMetadataFields")
        Return r
    End Function

    Dim metaFieldsSentItems As String
    Public Function getSentItemMetadataFields() As String
        Log.WriteToLogExtra("Start getSentItemMetadataFields")
        Dim r As String = metaFieldsSentItems
        ' Caches like getMetadataFields, except that an empty reply also turns
        ' LoadMetaFieldsSentItems off for the rest of the session.
        If LoadMetaFieldsSentItems And metaFieldsSentItems Is Nothing Then
            'Read the metafields
            Try
                r = toolkit.postData("command=outlook_get_sent_item_metadata_fields", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getSentItemMetadataFields (command=outlook_get_sent_item_metadata_fields)")
            End Try
            If r = "" Then LoadMetaFieldsSentItems = False
            metaFieldsSentItems = r
        End If
        Log.WriteToLogExtra("Stop getSentItemMetadataFields")
        Return r
    End Function

    Dim metaFieldsPlaceBy As String
    Public Function getPlaceUsingMetadataFields() As String
        Log.WriteToLogExtra("Start getPlaceUsingMetadataFields")
        Dim r As String = metaFieldsPlaceBy
        ' Caches like getMetadataFields; a request is made only when loadmetafieldsplaceby was in
        ' the settings.
        If LoadMetaFieldsPlaceBy And metaFieldsPlaceBy Is Nothing Then
            'Read the metafields
            Try
                r = toolkit.postData("command=outlook_place_using_metadata_fields", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getPlaceUsingMetadataFields (command=outlook_place_using_metadata_fields)")
            End Try
            metaFieldsPlaceBy = r
        End If
        Log.WriteToLogExtra("Stop getPlaceUsingMetadataFields")
        Return r
    End Function

    Dim categoryList As String
    Public Function getCategoryList() As String
        Log.WriteToLogExtra("Start getCategoryList")
        Dim r As String = categoryList
        ' LoadCategories starts True, and only loadcategories:no: skips the request, in which case
        ' Nothing is returned.
        If LoadCategories And categoryList Is Nothing Then
            'Read the category list
            Try
                r = toolkit.postData("command=outlook_get_category_list", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getCategoryList (command=outlook_get_category_list)")
            End Try
            categoryList = r
        End If
        Log.WriteToLogExtra("Stop getCategoryList")
        Return r
    End Function

#End Region

#Region "Commando's aan workflow"

    ''' <summary>
    ''' An empty reply or a failed request yields "allow". The folder is put into the query as
    ''' given, without encodeTheString.
    ''' </summary>
    Public Function checkFolderRights(folder As String) As String
        Log.WriteToLogExtra("Start checkFolderRights folder=" + folder)
        Dim r As String = ""
        Try
            r = toolkit.postData("command=outlook_checkrights_folder&folder=" + folder, "")
        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.checkFolderRights (command=outlook_checkrights_folder)")
        End Try
        If r = "" Then r = "allow"
        Log.WriteToLogExtra("Stop checkFolderRights")
        Return r
    End Function

    ''' <summary>
    ''' Only %, &amp; and + are escaped, since they would split or alter the form fields. "R&amp;D +
    ''' QA 5%" becomes "R%26D %2B QA 5%25".
    ''' </summary>
    Function encodeTheString(ByVal TheName As String) As String
        Log.WriteToLogExtra("Start encodeTheString")
        ' % is replaced first; otherwise the % introduced by "%26" and "%2B" would be escaped
        ' again into "%2526" and "%252B".
        Dim encodedname As String = TheName.Replace("%", "%25").Replace("&", "%26").Replace("+", "%2B")
        Log.WriteToLogExtra("Stop encodeTheString")
        Return encodedname
    End Function

    ''' <summary>
    ''' The titles are escaped but the folder id is not. An empty reply or a failed request returns
    ''' "failed".
    ''' </summary>
    Public Function addDmsFolder(ByVal folder As String, ByVal shorttitle As String, ByVal longtitle As String) As String
        Log.WriteToLogExtra("Start addDmsFolder folder=" + folder)
        Dim r As String = ""
        shorttitle = encodeTheString(shorttitle)
        longtitle = encodeTheString(longtitle)
        Try
            r = toolkit.postData("command=outlook_addfolder&folder=" + folder + "&shorttitle=" + shorttitle + "&longtitle=" + longtitle, "")
        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.addDmsFolder (command=outlook_addfolder)")
        End Try
        If r = "" Then r = "failed"
        Log.WriteToLogExtra("Stop addDmsFolder")
        Return r
    End Function


#End Region


    ''' <summary>
    ''' Removes from Deleted Items the instruction mails that colInspectors_NewInspector and
    ''' Application_Startup marked "to be deleted". An item must match both the subject and the To
    ''' text. Items of other classes are skipped. The final GC.Collect frees the item wrappers made
    ''' in the loop.
    ''' </summary>
    Private Sub cleanUpRecycleBin()
        Log.WriteToLogExtra("Start cleanUpRecycleBin")
        Try
            Dim df As MAPIFolder = Application.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            Dim obj As Object
            ' Backwards by index: deleting an item shifts the ones after it.
            For i As Integer = df.Items.Count To 1 Step -1
                obj = df.Items(i)
                If obj.MessageClass = "IPM.Note" Then
                    If obj.Subject.Equals("to be deleted") And obj.To.Equals("OpenIMSInstructionFile") Then
                        Log.WriteToLog("cleanUpRecycleBin deleting " & obj.EntryID)
                        obj.Delete()
                    End If
                    obj = Nothing
                End If
            Next
            GC.Collect()
        Catch ex As Exception
            Log.WriteToLog(ex)
        End Try
        Log.WriteToLogExtra("Stop cleanUpRecycleBin")
    End Sub


    ''' <summary>
    ''' Acts only in mail folders. The choice is stored under OpenIMSPanelVisible ("no" when hidden,
    ''' "" when shown), and explorer_FolderSwitch reads it to decide whether to show the pane again.
    ''' A missing pane throws into the empty catch.
    ''' </summary>
    Sub TogglePanel()
        Dim activeExplorer As Outlook.Explorer = Application.ActiveExplorer
        Try
            If activeExplorer.CurrentFolder.DefaultMessageClass = "IPM.Note" Then
                If taskpane.Visible Then
                    taskpane.Visible = False
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", "no", Microsoft.Win32.RegistryValueKind.String)
                Else
                    taskpane.Visible = True
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", "", Microsoft.Win32.RegistryValueKind.String)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With storepanelwidth on, the width is saved when hiding and restored when showing. A missing
    ''' or non-numeric value parses to 0 and keeps the current width.
    ''' </summary>
    Sub TogglePanelOUD()
        MsgBox("1 taskpane=" + taskpane.Width.ToString + " uc=" + controlOpenIMSAdvanced.Width.ToString)
        If taskpane.Visible Then
            If StorePanelWidth Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", taskpane.Width.ToString, Microsoft.Win32.RegistryValueKind.String)
            End If
            taskpane.Visible = False
        Else
            If StorePanelWidth Then
                Dim valuestr As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", Nothing)
                Dim val As Int32
                Int32.TryParse(valuestr, val)
                If val > 0 Then
                    taskpane.Width = val
                End If
            End If
            taskpane.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the opened item into the explorer selection, as InspectorButtonClick does, but for
    ''' ribbon actions. An item with an empty EntryID, such as a new unsaved mail, is left out, and
    ''' the selection stays as it was.
    ''' </summary>
    Sub handleSelectionCallsForRibbon()
        Try
            If Not Application.ActiveInspector.CurrentItem.EntryID = "" Then
                Application.ActiveExplorer.ClearSelection()
                Application.ActiveExplorer.AddToSelection(Application.ActiveInspector.CurrentItem)
            End If
        Catch ex As Exception
            Log.WriteToLog("handleSelectionCallsForRibbon exception: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called at the end of MakeButtons, after the settings are read. With disableOutlookLogging
    ''' set, doLog is switched off and ClearLogging is called; otherwise one line notes that logging
    ''' stays on.
    ''' </summary>
    Sub CheckLogging()
        Log.WriteToLogExtra("ThisAddIn: Start CheckLogging")
        If disableOutlookLogging Then
            Log.doLog = False
            Log.ClearLogging()
        Else
            Log.WriteToLog("ThisAddIn: disableOutlookLogging = False")
        End If
        Log.WriteToLogExtra("ThisAddIn: Stop CheckLogging")
    End Sub

End Class
