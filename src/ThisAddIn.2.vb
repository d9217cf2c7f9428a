Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Outlook

Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    Public toolkit As OpenIMSToolkit
    ''' <summary>
    ''' Inspectors collection whose NewInspector event routes every opened item through
    ''' colInspectors_NewInspector.
    ''' </summary>
    Private WithEvents colInspectors As Outlook.Inspectors
    ''' <summary>
    ''' Side panel shown or hidden by explorer_FolderSwitch and TogglePanel; Application_Quit reads
    ''' its Width when StorePanelWidth is set, so it must exist by then.
    ''' </summary>
    Public taskpane As Microsoft.Office.Tools.CustomTaskPane
    Private WithEvents InspectorItem As Outlook.MailItem
    Public controlOpenIMSAdvanced As ControlOpenIMSAdvanced

    Private WithEvents explorers As Outlook.Explorers
    Private WithEvents explorer As Outlook.Explorer
    Private showOldStyleButtons As Boolean = False
    Private WithEvents currentExplorer As Outlook.Explorer = Nothing
    ''' <summary>
    ''' Any item assigned here gets its Open event cancelled by mail_Open, which keeps an
    ''' instruction message from being reopened in a new window.
    ''' </summary>
    Private WithEvents mail As Outlook.MailItem
    Private WithEvents doc As Outlook.DocumentItem
    ''' <summary>
    ''' Sibling-folder collection of the last paste target, assigned in explorer_BeforeItemPaste, so
    ''' that FolderChange fires for the target folder.
    ''' </summary>
    Private WithEvents folders As Outlook.Folders
    Private WithEvents buttonMailToDMS As CommandBarButton
    Private WithEvents buttonMailToDMSIn As CommandBarButton
    Private WithEvents buttonAttachmentToDMS As CommandBarButton
    Private WithEvents buttonOverwriteExistingdocument As CommandBarButton
    Private WithEvents inspButtonMailToDMS As CommandBarButton
    Private WithEvents inspButtonAttachmentToDMS As CommandBarButton
    Private WithEvents inspButtonMailToDMSIn As CommandBarButton
    Private WithEvents inspButtonAddAttachments As CommandBarButton
    Private WithEvents inspButtonOverwriteExistingDocument As CommandBarButton
    Public commandbar As CommandBar
    Private buttonMailToDMSAllowed As Boolean = False
    Private buttonMailToDMSInAllowed As Boolean = False
    Private buttonOverwriteExistingdocumentAllowed As Boolean = False
    Private buttonAttachmentToDMSAllowed As Boolean = False
    ''' <summary>
    ''' Paste target remembered by explorer_BeforeItemPaste; folders_FolderChange acts only when the
    ''' changed folder has the same EntryID.
    ''' </summary>
    Private currentChangedFolder As Outlook.MAPIFolder
    Private showButtonsInDetailView As Boolean = False
    Private showAddAttachmentsButton As Boolean = False
    Private ignoreImageAttachments As Boolean = True
    Public excludeImageTypes As String
    Private excludeImageTypesChecked As Boolean = False
    Private ignoreStripAttachments As Boolean = False
    Private usePartialCasetree As Boolean = False
    Private processAttachments As Boolean = False
    Private retainSetCategory As Boolean = False
    Private disableLinkedFolders As Boolean = False
    Private disableEventsBecauseNoPanel As Boolean = False
    Dim forceHTMLBody As Boolean = False
    Private delayTimeTreeExpandeNode As Integer = 1000
    ''' <summary>
    ''' Panel mode; "none" disables the panel logic in explorer_FolderSwitch, while "advanced",
    ''' "contact" and "advancedinv" enable contact loading on selection change.
    ''' </summary>
    Private panelToShow As String = "none"
    Public outlookallowsubtrees As Boolean = False
    Dim disableOutlookLogging As Boolean = False
    Dim ignoreServerCertificate As Boolean = False
    Private useSlowContactPanel As Boolean = False
    Dim noSiteOnDoubleclick As Boolean = False
    Dim skipEmailsWithoutAttachments As Boolean = False
    Private StorePanelWidth As Boolean = False
    Dim ShowToggleOpenIMSPanel As Boolean = False
    Dim ShowSelectAll As Boolean = False
    Dim AddCodeToSubject As Boolean = False
    Dim addtowidth As Integer = 0
    Dim addtoheight As Integer = 0
    Dim sleepaftercopy As Integer = 0
    Private protocoltouse As String = "http://"
    ' Store for the most recent selected contact
    Private lastcontact As String = ""
    ''' <summary>
    ''' EntryID of the item whose sender was last passed to loadContact; reselecting the same item
    ''' then skips the reload.
    ''' </summary>
    Private lastentry As String = ""
    ''' <summary>
    ''' Gate checked first by ConnectionCheck: when False, no server request is made at all.
    ''' </summary>
    Private isconnected As Boolean = True
    ''' <summary>
    ''' Result of the last LLConnectionCheck; application_ItemSend reads it as a cheap pre-check
    ''' before doing a full ConnectionCheck.
    ''' </summary>
    Public connected As Boolean = False
    ''' <summary>
    ''' Command bars of the active explorer; their OnUpdate event is where the context-menu buttons
    ''' are created or hidden.
    ''' </summary>
    Private WithEvents ActiveExplorerCBars As CommandBars
    Private WithEvents ContextButton As CommandBarButton
    Private WithEvents ContextButtonDirect As CommandBarButton
    Private WithEvents ContextButtonAttachment As CommandBarButton
    ''' <summary>
    ''' Context-menu controls found or added by AddContextButton; OnUpdate hides them through these
    ''' fields when the selection holds no matching items.
    ''' </summary>
    Private Control As CommandBarControl
    Private ControlDirect As CommandBarControl
    Private ControlAttachment As CommandBarControl
    ''' <summary>
    ''' Decide whether a newly added context button starts visible; they are read only when the
    ''' control is first created.
    ''' </summary>
    Private ContextButtonAllowed As Boolean = False
    Private ContextButtonDirectAllowed As Boolean = False
    Private ContextButtonAttachmentAllowed As Boolean = False
    Private IsOutlook2010 As Boolean
    Private WithEvents currentSelection As Outlook.Selection
    Public allowUploads As Boolean = True
    Public openimsribbon As RibbonOpenIMS
    Public Log As New AddinLog
    Public SentEmailToSpecifiedFolder As Boolean = False
    Public ProcessSentItemsWhenSubjectContains As String = ""
    Public ProcessSentItemsRequiredFields As String = ""
    Public ProcessPlaceByMetadataRequiredFields As String = ""
    ''' <summary>
    ''' Set while ChangingBar edits a bar, so the OnUpdate raised by that edit returns at once
    ''' instead of re-entering AddContextButton.
    ''' </summary>
    Private IgnoreCommandbarsChanges As Boolean
    ''' <summary>
    ''' Value of IgnoreCommandbarsChanges saved by ChangingBar(False) and put back by
    ''' ChangingBar(True); a nested pair would overwrite it.
    ''' </summary>
    Private PreviousIgnoreCommandbarsChanges As Boolean
    ''' <summary>
    ''' Whether the bar being edited had msoBarNoCustomize set, so ChangingBar(True) restores that
    ''' bit only when it was there before.
    ''' </summary>
    Private CommandBarProtection As Boolean
    Private useCustomWidthOpenImsPanel As Boolean = False
    Private customWidthOpenImsPanel As String = ""
    ''' <summary>
    ''' Bodies of instruction messages already handled; a second NewInspector for the same body
    ''' deletes the message instead of starting another thread.
    ''' </summary>
    Private processedLinks As New ArrayList
    ''' <summary>
    ''' Server reply cache for getMetadataFields; Nothing means not fetched yet.
    ''' </summary>
    Private metaFields As String
    Public LoadExtraMetaFields As Boolean = False
    ''' <summary>
    ''' Cache for getSentItemMetadataFields; Nothing means not fetched yet.
    ''' </summary>
    Private metaFieldsSentItems As String
    Public LoadMetaFieldsSentItems As Boolean = False
    ''' <summary>
    ''' Cache for getPlaceUsingMetadataFields; Nothing means not fetched yet.
    ''' </summary>
    Private metaFieldsPlaceBy As String
    Public LoadMetaFieldsPlaceBy As Boolean = False
    ''' <summary>
    ''' Cache for getCategoryList; Nothing means not fetched yet.
    ''' </summary>
    Private categoryList As String
    Public AttachmentsCheckedByDefault As Boolean = False
    Public CaseSearchUtf As Boolean = False
    Public LoadCategories As Boolean = True
    ''' <summary>
    ''' Runs for every opened item. A note addressed to the instruction marker has its body used as
    ''' an instruction: the first time, it is recorded, its text is replaced by a notice and a
    ''' worker thread is started; a repeat is renamed, saved, deleted and purged from Deleted Items.
    ''' Other notes get inspector buttons and then have their COM reference released. Document items
    ''' are kept in doc, and anything else clears both mail and doc.
    ''' </summary>
    Private Sub colInspectors_NewInspector(ByVal Inspector As Outlook.Inspector) Handles colInspectors.NewInspector
        Log.WriteToLogExtra("Start colInspectors_NewInspector")
        ' With strDisableNewInspector set to "yes", the handler does nothing beyond logging, so
        ' instruction messages are not processed either.
        If toolkit.strDisableNewInspector.Equals("yes") = False Then
            ' Late-bound Object, so MessageClass, To, Body and close resolve at run time for any
            ' item type the inspector holds.
            Dim objCurrentItem
            objCurrentItem = Inspector.CurrentItem
            Log.WriteToLog("Opened object (" + objCurrentItem.MessageClass + ")")
            If objCurrentItem.MessageClass = "IPM.Note" Then
                If objCurrentItem.To = "OpenIMSInstructionFile" Then
                    Dim str As String
                    str = objCurrentItem.Body
                    Log.WriteToLog("colInspectors_NewInspector processedLinks.Contains(str): " + processedLinks.Contains(str).ToString)
                    ' A repeat of an already handled body means the instruction has already been
                    ' started; the message is only removed.
                    If processedLinks.Contains(str) Then
                        ' This exact subject, together with the To marker, is what
                        ' cleanUpRecycleBin matches on to purge the item from Deleted Items.
                        objCurrentItem.Subject = "to be deleted"
                        objCurrentItem.close(Outlook.OlInspectorClose.olSave)
                        objCurrentItem.delete()
                        objCurrentItem = Nothing
                        ' Delete only moves the item to Deleted Items; this pass removes it from
                        ' there as well.
                        cleanUpRecycleBin()
                        Log.WriteToLog("colInspectors_NewInspector ignored and closed object")
                    Else
                        ' Recorded before the thread starts, so a reopen during processing already
                        ' counts as a duplicate.
                        processedLinks.Add(str)
                        Dim inst As New Instructions
                        Log.WriteToLog("colInspectors_NewInspector OpenIMSInstructionFile found: " + str.Trim)
                        Try
                            objCurrentItem.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                            objCurrentItem.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                            ' inst.init is evaluated here on the event thread, with the open item
                            ' passed in, and its result is handed to toolkit.startThread.
                            toolkit.startThread(inst.init(str, toolkit, objCurrentItem))
                            Log.WriteToLog("colInspectors_NewInspector thread added")
                        Catch ex As Exception
                            Log.WriteToLog("Exception #03 " + ex.Message + vbNewLine + ex.StackTrace)
                        End Try
                        ' Holding the instruction item in mail hooks mail_Open, which cancels any
                        ' later attempt to open it.
                        mail = objCurrentItem
                    End If
                Else
                    ' Buttons are added before the reference is released, since
                    ' DoMakeButtonsInspector receives the inspector and not the item.
                    DoMakeButtonsInspector(Inspector)
                    ' ReleaseComObject returns the remaining reference count, and the release is
                    ' repeated at most three times. Example: with a count of 2, the first call
                    ' leaves 1 and the second leaves 0, so the third is skipped.
                    Dim iCnt As Integer = Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem)
                    If iCnt > 0 Then
                        iCnt = Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem)
                        If iCnt > 0 Then
                            iCnt = Runtime.InteropServices.Marshal.ReleaseComObject(objCurrentItem)
                        End If
                    End If
                    ' Lets pending finalizers for the released wrappers run before the handler
                    ' returns.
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
            ' After the duplicate path objCurrentItem is Nothing, and on the release path the
            ' wrapper may be gone, so the late-bound MessageClass can throw; the catch logs
            ' without it.
            Try
                Log.WriteToLog("Closed object (" + objCurrentItem.MessageClass + ")")
            Catch e As Exception
                Log.WriteToLog("Closed object")
            End Try
        End If

        Log.WriteToLogExtra("Stop colInspectors_NewInspector")
    End Sub

    ''' <summary>
    ''' When StorePanelWidth is set, saves the current panel width to the registry so a later
    ''' session can restore it.
    ''' </summary>
    Private Sub Application_Quit() Handles Application.Quit
        Log.WriteToLog("Plugin has quit")
        If StorePanelWidth Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", taskpane.Width.ToString(), Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when isconnected is set, toolkit.CheckSettings passes and
    ''' LLConnectionCheck succeeds. Every call makes fresh server requests, so each upload action
    ''' pays that round trip.
    ''' </summary>
    Public Function ConnectionCheck() As Boolean
        Log.WriteToLog("Begin ConnectionCheck")
        Dim llcheckOk As Boolean = False
        If isconnected = False Then
            Log.WriteToLog("ConnectionCheck returned false")
            Return False
        End If
        If toolkit.CheckSettings Then
            If LLConnectionCheck() Then
                llcheckOk = True
            End If
        End If
        If llcheckOk Then
            Log.WriteToLog("ConnectionCheck returned true")
            Return True
        End If
        Log.WriteToLog("ConnectionCheck returned false")
        Return False
    End Function

    ''' <summary>
    ''' Asks the server for client buttons and treats any reply containing "ok" as success. A
    ''' single-try request comes first; if it fails, the protocol is switched to HTTPS and the
    ''' request is retried once; a final postData must also succeed. Example: the HTTP reply lacks
    ''' "ok" and the HTTPS reply and postData both contain it, so the result is True, connected is
    ''' True and HTTPS stays in use.
    ''' </summary>
    Public Function LLConnectionCheck() As Boolean
        Log.WriteToLog("Begin LLConnectionCheck")
        Dim str As String

        str = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        ' InStr returns 0 when "ok" does not occur anywhere in the reply, including an empty
        ' reply.
        If InStr(str, "ok") = 0 Then
            protocoltouse = "https://"
            str = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        End If
        If InStr(str, "ok") = 0 Then

            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        End If
        str = toolkit.postData("command=outlook_get_clientbuttons", "")
        If InStr(str, "ok") = 0 Then
            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        End If
        Log.WriteToLog("LLConnectionCheck returned true")
        connected = True
        Return True
    End Function


    ''' <summary>
    ''' Reading Item(1).Subject throws when nothing is selected, which jumps to the catch and skips
    ''' the contact loading.
    ''' </summary>
    Public Sub explorer_SelectionChangeEvent()
        Log.WriteToLogExtra("Start explorer_SelectionChangeEvent")
        Try
            Dim subject As String = Application.ActiveExplorer.Selection.Item(1).Subject
            ' Contact loading happens only in the three panel modes that show it, and only while
            ' the panel's centre section is visible.
            If panelToShow = "advanced" Or panelToShow = "contact" Or panelToShow = "advancedinv" Then
                If controlOpenIMSAdvanced.PanelCenterSpec.Visible Then
                    Try
                        getActiveItemAndLoadContact()
                    Catch ex As Exception
                    End Try
                End If
                If Not controlOpenIMSAdvanced.PanelCenterSpec.Visible Then
                End If
            End If
        Catch ex As Exception

        End Try
        Log.WriteToLogExtra("Stop explorer_SelectionChangeEvent")
    End Sub


    ''' <summary>
    ''' Reads subject, sender name, address and EntryID of the first selected item, using
    ''' Redemption's SafeMailItem for the sender fields. It calls loadContact only when the EntryID
    ''' differs from lastentry. A failure part-way through leaves the later values empty. Example:
    ''' if the sender read throws, entry stays empty, and a non-empty lastentry still triggers a
    ''' load with an empty name and address.
    ''' </summary>
    Public Sub getActiveItemAndLoadContact()
        Log.WriteToLogExtra("Start getActiveItemAndLoadContact")
        Dim subject As String = ""
        Dim Name As String = ""
        Dim entry As String = ""
        Dim Address As String = ""
        Try
            Dim objCurrentItem
            objCurrentItem = Application.ActiveExplorer.Selection.Item(1)
            Dim SMail As Redemption.SafeMailItem = CreateObject("Redemption.SafeMailItem")
            SMail.Item = objCurrentItem
            subject = objCurrentItem.Subject

            Name = SMail.Sender.Name
            Address = SMail.Sender.Address

            entry = objCurrentItem.EntryID
        Catch ex As Exception
        End Try

        If entry <> lastentry Then
            controlOpenIMSAdvanced.loadContact(subject, Name, Address)
            lastcontact = Name
            lastentry = entry
        End If
        Log.WriteToLogExtra("Stop getActiveItemAndLoadContact")
    End Sub


    ''' <summary>
    ''' Creates the ribbon with a reference back to this add-in and keeps it in openimsribbon, so
    ''' other code can reach the same ribbon instance.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Log.WriteToLogExtra("Start CreateRibbonExtensibilityObject")
        openimsribbon = New RibbonOpenIMS(Me)

        Log.WriteToLogExtra("Stop CreateRibbonExtensibilityObject")
        Return openimsribbon
    End Function


    ''' <summary>
    ''' Makes the explorer selection equal to the item open in the inspector, because ButtonClick
    ''' always acts on ActiveExplorer.Selection. A failure, for example with no active explorer, is
    ''' ignored and the click is still dispatched.
    ''' </summary>
    Private Sub InspectorButtonClick(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")
        Try
            Application.ActiveExplorer().ClearSelection()
            Application.ActiveExplorer().AddToSelection(Application.ActiveInspector().CurrentItem)
        Catch e As Exception

        End Try
        ButtonClick(ctrl, Cancel)
        Log.WriteToLogExtra("Stop InspectorButtonClick")
    End Sub


    ''' <summary>
    ''' Dispatches a click by comparing ctrl.Tag with the tags of the explorer buttons and of the
    ''' inspector buttons. It returns early when ConnectionCheck fails. It starts an upload thread
    ''' or opens a dialog for the chosen action.
    ''' </summary>
    Private Sub ButtonClick(ByVal ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start InspectorButtonClick")

        If (ConnectionCheck() = False) Then
            Exit Sub
        End If
        Dim TagMailToDMS As String = ""
        Dim TagAttachmentToDMS As String = ""
        Dim TagOverwriteExistingDocument As String = ""
        Dim TagMailToDMSIn As String = ""
        Dim TagAddAttachments As String = ""
        ' Inspector buttons may not exist yet; their tags then stay at the empty defaults, and
        ' only the explorer button tags can match.
        Try
            TagMailToDMS = inspButtonMailToDMS.Tag
            TagAttachmentToDMS = inspButtonAttachmentToDMS.Tag
            TagOverwriteExistingDocument = inspButtonOverwriteExistingDocument.Tag
            TagMailToDMSIn = inspButtonMailToDMSIn.Tag
            TagAddAttachments = inspButtonAddAttachments.Tag

        Catch ex As Exception
            Log.WriteToLog("Inspectorbuttons not defined yet")
        End Try


        Log.WriteToLog("Button with tag " + ctrl.Tag + " was clicked in ThisAddIn.ButtonClick")

        ' Whole-mail upload uses mode 2, the same mode the mail context button passes to
        ' getThread.
        If ctrl.Tag = buttonMailToDMS.Tag Or ctrl.Tag = TagMailToDMS Then
            Try
                Dim td As New toDMS
                toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
            Catch ex As Exception

            End Try
        ElseIf ctrl.Tag = buttonAttachmentToDMS.Tag Or ctrl.Tag = TagAttachmentToDMS Then
            Try
                Dim td As New toDMS
                toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
            Catch ex As Exception

            End Try
        ElseIf ctrl.Tag = buttonOverwriteExistingdocument.Tag Or ctrl.Tag = TagOverwriteExistingDocument Then
            Try
                Dim attsel As New AttachmentSelect(toolkit)
                attsel.setEmails(Application.ActiveExplorer.Selection)
                attsel.ShowDialog()
                If Not attsel.resultattachment Is Nothing Then
                    Dim il As New IntelligentLocation(toolkit, attsel.resultattachment, Me)
                    il.ShowDialog()
                    If il.retfile <> Nothing Then
                        Dim td As New toDMS
                        toolkit.startThread(td.getThread(attsel.resultattachment, "", il.retfile, toolkit))
                    ElseIf il.retfolder <> Nothing Then
                        Dim td As New toDMS
                        toolkit.startThread(td.getThread(attsel.resultattachment, il.retfolder, "", toolkit))
                    End If
                ElseIf Not attsel.resultemail Is Nothing Then
                    Dim il As New IntelligentLocation(toolkit, attsel.resultemail, Me)
                    il.ShowDialog()
                    If il.retfile <> Nothing Then
                        Dim td As New toDMS
                        toolkit.startThread(td.getThread(attsel.resultemail, "", il.retfile, toolkit))
                    ElseIf il.retfolder <> Nothing Then
                        Dim td As New toDMS
                        toolkit.startThread(td.getThread(attsel.resultemail, il.retfolder, "", toolkit))
                    End If
                End If

            Catch ex As Exception
                MsgBox(ex.Message + ex.StackTrace)
            End Try
        ElseIf ctrl.Tag = buttonMailToDMSIn.Tag Or ctrl.Tag = TagMailToDMSIn Then
            ' DestinationFolder comes from the toolkit, and addin is set so the dialog can call
            ' back into this class.
            Dim df As DestinationFolder = toolkit.getDestFolder
            df.addin = Me
            Try
                ' A failed recent-folder update is shown and rethrown, so the outer catch closes
                ' the dialog before it appears.
                Try
                    df.updateRecentFolders2()
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Throw ex
                End Try
                ' The selection is handed over after Show, so the dialog is already open when it
                ' receives the items.
                df.Show()
                df.setSelection(Application.ActiveExplorer.Selection)
            Catch ex As Exception
                df.Close()
            End Try

        ElseIf ctrl.Tag = TagAddAttachments Then
            Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 1")
            Try
                Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 2")
                Dim df As AddAttachments = toolkit.getAddAttach()
                Try
                    Log.WriteToLog("ThisAddIn.ButtonClick before AddAttachments 3")
                    df.Show()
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
    End Sub

    ''' <summary>
    ''' Cancels every open of the item held in mail, which keeps an instruction message from opening
    ''' in a window.
    ''' </summary>
    Private Sub mail_Open(ByRef Cancel As Boolean) Handles mail.Open
        Log.WriteToLogExtra("mail_Open called")
        Cancel = True

    End Sub

    ''' <summary>
    ''' Removes the add-in's command bar, looked up by commandbar.Name, from the active explorer on
    ''' shutdown.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Log.WriteToLog("ThisAddin.ThisAddin_Shutdown was called")
        Application.ActiveExplorer().CommandBars(commandbar.Name).Delete()
    End Sub

    ''' <summary>
    ''' Raised whenever command bars refresh. It adds or refreshes the context-menu buttons when the
    ''' selection holds mails or attachments, and hides them otherwise. It returns at once while
    ''' ChangingBar is editing a bar, because editing raises this event again.
    ''' </summary>
    Private Sub ActiveExplorerCBars_OnUpdate() Handles ActiveExplorerCBars.OnUpdate
        Log.WriteToLogExtra("Start ActiveExplorerCBars_OnUpdate")
        ' When an explorer is loaded this gives an errror  
        ' make sure it does not complain
        Dim ContextMenu As Microsoft.Office.Core.CommandBar = Nothing
        If IgnoreCommandbarsChanges Then
            Exit Sub
        End If
        Try
            ' The lookup can throw while an explorer is still loading; ContextMenu then stays
            ' Nothing and nothing is changed.
            ContextMenu = ActiveExplorerCBars.Item("Context Menu")
        Catch e As Exception

        End Try

        If Not ContextMenu Is Nothing Then
            ' toolkit.aantalItems with False counts selected items for the mail buttons; with
            ' True, for the attachment button.
            Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, False)
            If aantal > 0 Then
                AddContextButton(ContextMenu, aantal, "email")
                AddContextButton(ContextMenu, aantal, "emaildirect")
            Else
                ' The controls are still Nothing if no button was ever added, so hiding them is
                ' wrapped in Try.
                Try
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
    End Sub

    ''' <summary>
    ''' Looks up the button of the given type by its tag and, if it exists, only sets its Priority.
    ''' Otherwise the bar is unprotected, the button is added with a singular or plural caption, its
    ''' visibility is set from the matching Allowed flag, and protection is restored. The button is
    ''' then stored in a WithEvents field so its Click reaches the handler. Captions are set only on
    ''' creation, so a later count does not change them.
    ''' </summary>
    Private Sub AddContextButton(ByVal ContextMenu As Microsoft.Office.Core.CommandBar, ByVal aantal As Integer, ByVal type As String)
        Log.WriteToLogExtra("Start AddContextButton")
        If type = "email" Then
            Control = ContextMenu.FindControl(MsoControlType.msoControlButton, , "contextMailToDMS", , )
            If Control Is Nothing Then
                ' Unprotects the bar and suppresses OnUpdate before controls are added; the
                ' matching ChangingBar(True) follows once the new control is set up.
                ChangingBar(ContextMenu, False)
                Try
                    ContextMenu.FindControl(MsoControlType.msoControlButton, , "contextMailToDMS", , ).Delete()
                Catch e As Exception
                End Try
                Control = ContextMenu.Controls.Add(MsoControlType.msoControlButton, , , , )
                Control.BeginGroup = True
                Control.Tag = "contextMailToDMS"
                If aantal > 1 Then
                    Control.Caption = toolkit.ML("Plaats e-mails in DMS ", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de " & CType(aantal, String) & " geselecteerde e-mails in het DMS", "Copy the " & CType(aantal, String) & " selected e-mails to DMS")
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
                ' Assigning to the WithEvents field is what connects this control's Click to
                ' ContextButton_Click.
                ContextButton = Control
                ContextButton.Style = MsoButtonStyle.msoButtonIconAndCaption
                ' Icon and caption style make the icon from getImage appear next to the text.
                ContextButton.Picture = getImage()
            Else
                Control.Priority = 1
            End If
        ElseIf type = "emaildirect" Then
            ' Same steps as the mail button, under the tag "contextMailToDMSIn"; its click is
            ' routed to ButtonClick as if the explorer button had been pressed.
            ControlDirect = ContextMenu.FindControl(MsoControlType.msoControlButton, , "contextMailToDMSIn", , )
            If ControlDirect Is Nothing Then
                ChangingBar(ContextMenu, False)
                Try
                    ContextMenu.FindControl(MsoControlType.msoControlButton, , "contextMailToDMSIn", , ).Delete()
                Catch e As Exception
                End Try
                ControlDirect = ContextMenu.Controls.Add(MsoControlType.msoControlButton, , , , )
                ControlDirect.Tag = "contextMailToDMSIn"
                If aantal > 1 Then
                    ControlDirect.Caption = toolkit.ML("Plaats e-mails rechtstreels in DMS ", "Copy directly e-mail to DMS")
                    ControlDirect.TooltipText = toolkit.ML("Plaats de " & CType(aantal, String) & " geselecteerde e-mails rechtstreeks in het DMS", "Copy the " & CType(aantal, String) & " selected e-mails directly to DMS")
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
                ContextButtonDirect.Style = MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonDirect.Picture = getImage()
            Else
                ControlDirect.Priority = 1
            End If
        ElseIf type = "attachment" Then
            ' Same steps again for attachments; no stale control is deleted first, and the plural
            ' caption includes the count.
            ControlAttachment = ContextMenu.FindControl(MsoControlType.msoControlButton, , "contextAttachmentToDMS", , )
            If ControlAttachment Is Nothing Then
                ChangingBar(ContextMenu, False)
                ControlAttachment = ContextMenu.Controls.Add(MsoControlType.msoControlButton, , , , )
                ControlAttachment.Tag = "contextAttachmentToDMS"
                If aantal > 1 Then
                    ControlAttachment.Caption = toolkit.ML("Plaats bijlagen in DMS", "Copy " & CType(aantal, String) & " attachments to DMS")
                    ControlAttachment.TooltipText = toolkit.ML("Plaats de " & CType(aantal, String) & " geselecteerde e-mails in het DMS", "Copy the " & CType(aantal, String) & " selected e-mails to DMS")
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
                ContextButtonAttachment.Style = MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonAttachment.Picture = getImage()
            Else
                ControlAttachment.Priority = 1

            End If
        End If
        Log.WriteToLogExtra("Stop AddContextButton")
    End Sub

    ''' <summary>
    ''' Must be called in pairs around a bar edit: False saves IgnoreCommandbarsChanges, sets it,
    ''' records whether msoBarNoCustomize was on and clears that bit; True restores the flag and
    ''' sets the bit again if it was on. Example: Protection NoCustomize|NoMove becomes NoMove after
    ''' False and NoCustomize|NoMove after True; other bits are never touched.
    ''' </summary>
    Private Sub ChangingBar(ByVal bar As CommandBar, ByVal Restore As Boolean)
        Log.WriteToLogExtra("Start ChangingBar bool=" + Restore.ToString)
        If Restore Then
            IgnoreCommandbarsChanges = PreviousIgnoreCommandbarsChanges
            If CommandBarProtection Then
                bar.Protection = bar.Protection Or MsoBarProtection.msoBarNoCustomize
            End If
        Else
            PreviousIgnoreCommandbarsChanges = IgnoreCommandbarsChanges
            IgnoreCommandbarsChanges = True
            CommandBarProtection = (bar.Protection And Microsoft.Office.Core.MsoBarProtection.msoBarNoCustomize) <> 0
            If CommandBarProtection Then
                bar.Protection = bar.Protection And Not MsoBarProtection.msoBarNoCustomize
            End If
        End If
        Log.WriteToLogExtra("Stop ChangingBar")
    End Sub

    ''' <summary>
    ''' Starts the whole-mail upload (mode 2) for the current selection; unlike ButtonClick, no
    ''' ConnectionCheck runs first.
    ''' </summary>
    Private Sub ContextButton_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButton.Click
        Log.WriteToLogExtra("Start ContextButton_Click")
        Try
            Dim td As New toDMS

            toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop ContextButton_Click")
    End Sub

    Private Sub ContextButtonDirect_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonDirect.Click
        MsgBox("direct context button clicked")
        ButtonClick(buttonMailToDMSIn, False)
    End Sub

    ''' <summary>
    ''' Starts the attachment upload (mode 1) for the current selection; errors in starting the
    ''' thread are swallowed.
    ''' </summary>
    Private Sub ContextButtonAttachment_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonAttachment.Click
        Log.WriteToLogExtra("Start ContextButtonAttachment_Click")

        Try
            Dim td As New toDMS
            toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
        Catch ex As Exception
        End Try
        Log.WriteToLogExtra("Stop ContextButtonAttachment_Click")
    End Sub

    Private Sub explorer_SelectionChange() Handles explorer.SelectionChange
        Log.WriteToLogExtra("Start explorer_SelectionChange")
        Dim activeExplorer As Outlook.Explorer
        activeExplorer = Application.ActiveExplorer
        ' With strLastMinuteItemCheck set to "yes", the button status refresh is skipped on
        ' selection change.
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
        Log.WriteToLogExtra("Stop explorer_SelectionChange")
    End Sub


    ''' <summary>
    ''' In mail folders, shows the panel unless the registry value written by TogglePanel is "no";
    ''' in other folders, or on any error, hides it. The button status refresh then follows, under
    ''' the same strLastMinuteItemCheck rule as selection changes.
    ''' </summary>
    Private Sub explorer_FolderSwitch() Handles explorer.FolderSwitch
        Log.WriteToLogExtra("Start explorer_FolderSwitch")
        If panelToShow <> "none" Then
            Dim activeExplorer As Outlook.Explorer
            activeExplorer = Application.ActiveExplorer
            Try
                Dim visible As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", Nothing)
                If (activeExplorer.CurrentFolder.DefaultMessageClass = "IPM.Note") Then
                    If Not (taskpane Is Nothing) Then
                        If Not taskpane.Visible And visible <> "no" Then
                            taskpane.Visible = True
                        End If
                    End If
                Else
                    If Not (taskpane Is Nothing) Then
                        If taskpane.Visible Then
                            taskpane.Visible = False
                        End If
                    End If
                End If
            Catch e As Exception
                If Not (taskpane Is Nothing) Then
                    If taskpane.Visible Then
                        taskpane.Visible = False
                    End If
                End If
            End Try
        End If
        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
        Log.WriteToLogExtra("Stop explorer_FolderSwitch")
    End Sub


    ''' <summary>
    ''' Runs before each send and never sets cancel, so the send always proceeds. A subject
    ''' containing the configured non-empty text opens the metadata dialog. Otherwise, when
    ''' new-inspector handling is on and SentEmailToSpecifiedFolder is set, the user is asked
    ''' whether to file the mail. Both paths skip non-note items and failed connection checks.
    ''' Example: with the text "[DMS]", the subject "Offer [DMS]" takes the first path.
    ''' </summary>
    Private Sub application_ItemSend(ByVal Item As Object, ByRef cancel As Boolean) Handles application.ItemSend
        Log.WriteToLogExtra("Start application_ItemSend")
        Log.WriteToLog("ItemSend event called")
        Try
            Log.WriteToLog("ItemSend event: subject=" & Item.Subject & " ProcessSentItemsWhenSubjectContains=" & ProcessSentItemsWhenSubjectContains)
            If (ProcessSentItemsWhenSubjectContains <> "" And Item.Subject.Contains(ProcessSentItemsWhenSubjectContains)) Then
                Log.WriteToLog("ItemSend event: subject contains requirement met")
                If (ConnectionCheck() = False) Then
                    Exit Sub
                End If
                If (Item.MessageClass <> "IPM.Note") Then
                    Exit Sub
                End If
                Log.WriteToLog("ItemSend event: start call to popup")
                Dim df As DestinationOnMetadata
                df = toolkit.getDestOnMeta()
                df.addin = Me
                df.setEmail(Item)
                df.Show()
                Log.WriteToLog("ItemSend event: end call to popup")
            Else
                If (Not toolkit.strDisableNewInspector.Equals("yes")) And SentEmailToSpecifiedFolder Then
                    Log.WriteToLog("ItemSend event: subject contains requirement NOT met")
                    ' connected holds the result of an earlier check; when it is False, the mail
                    ' is sent without the extra server round trip.
                    If (connected = False) Then
                        Exit Sub
                    End If
                    Dim df As DestinationFolder = toolkit.getDestFolder
                    If (ConnectionCheck() = False) Then
                        Exit Sub
                    End If
                    If (Item.MessageClass <> "IPM.Note") Then
                        Exit Sub
                    End If
                    df.addin = Me
                    Dim answer As MsgBoxResult = MsgBox(toolkit.ML("Deze e-mail in het DMS plaatsen?", "Put this e-mail in the DMS?"), MsgBoxStyle.YesNo, toolkit.ML("OpenIMS Outlook registratie", "OpenIMS Outlook registration"))
                    If answer = MsgBoxResult.Yes Then
                        Try
                            ' As in ButtonClick, a failed recent-folder update is shown and
                            ' rethrown, so the outer catch closes the dialog.
                            Try
                                df.updateRecentFolders2()
                            Catch ex As Exception
                                MsgBox(ex.Message)
                                Throw ex
                            End Try
                            df.setEmail(Item)
                            df.Show()
                        Catch ex As Exception
                            df.Close()
                        End Try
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

    Private Sub updatebuttonstatus_Uitgezet()
        Log.WriteToLogExtra("Start updatebuttonstatus")
        Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, False)
        If aantal > 0 And allowUploads Then
            buttonMailToDMS.Enabled = True
            buttonMailToDMSIn.Enabled = True
            buttonOverwriteExistingdocument.Enabled = True
        Else
            buttonMailToDMSIn.Enabled = False
            buttonMailToDMS.Enabled = False
            buttonOverwriteExistingdocument.Enabled = False
        End If
        Dim aantalatt As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, True)
        If aantalatt > 0 And allowUploads Then
            buttonAttachmentToDMS.Enabled = True
        Else
            buttonAttachmentToDMS.Enabled = False
        End If
        Log.WriteToLogExtra("Stop updatebuttonstatus")
    End Sub

    ''' <summary>
    ''' Stores the flag in allowUploads; of all the buttons, only buttonMailToDMSIn is enabled or
    ''' disabled directly here, so it must already exist.
    ''' </summary>
    Public Sub enableButtons(ByVal b As Boolean)
        Log.WriteToLogExtra("Start enableButtons")
        allowUploads = b
        buttonMailToDMSIn.Enabled = b
        Log.WriteToLogExtra("Stop enableButtons")
    End Sub
    ''' <summary>
    ''' Turns the icon resource into an IPictureDisp, the type CommandBarButton.Picture needs, by
    ''' way of an ImageList bitmap. On failure it shows the message and returns Nothing.
    ''' </summary>
    Private Function getImage() As stdole.IPictureDisp
        Log.WriteToLogExtra("Start getImage")
        Dim retimage As stdole.IPictureDisp = Nothing
        Try

            Dim save_ico As Icon = My.Resources.save_outlook3

            Dim ImageList1 As New ImageList()
            ImageList1.Images.Add(save_ico)
            retimage = Outlook_Integration2010.ConvertImage.Convert(ImageList1.Images(0))
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Log.WriteToLogExtra("Stop getImage")
        Return retimage
    End Function

    ''' <summary>
    ''' Hooks the target's parent Folders collection so its FolderChange event fires for the target,
    ''' and remembers the target for the comparison in folders_FolderChange.
    ''' </summary>
    Private Sub explorer_BeforeItemPaste(ByRef ClipboardContent As Object, ByVal Target As Microsoft.Office.Interop.Outlook.MAPIFolder, ByRef Cancel As Boolean)
        Log.WriteToLogExtra("Start explorer_BeforeItemPaste")
        folders = Target.Parent.Folders
        currentChangedFolder = Target
        Log.WriteToLogExtra("Stop explorer_BeforeItemPaste")
    End Sub

    ''' <summary>
    ''' Starts a mode-3 upload of the current selection, with the folder and this add-in set on
    ''' toDMS. It runs only when linked folders are enabled, the changed folder is the paste target,
    ''' and the folder's WebViewURL starts with the 10-character scheme prefix. If no paste target
    ''' is recorded, the EntryID read throws and the catch ignores it.
    ''' </summary>
    Private Sub folders_FolderChange(ByVal Folder As Outlook.MAPIFolder) Handles folders.FolderChange
        Log.WriteToLogExtra("Start folders_FolderChange")
        Try
            If Not disableLinkedFolders Then
                If currentChangedFolder.EntryID = Folder.EntryID And Left(Folder.WebViewURL, 10) = "openims://" Then
                    Dim td As New toDMS
                    td.folder = Folder
                    td.addin = Me
                    toolkit.startThread(td.getThread(Application.ActiveExplorer.Selection, 3, toolkit))
                Else
                End If
            End If
        Catch ex As Exception

        End Try
        Log.WriteToLogExtra("Stop folders_FolderChange")
    End Sub

    ''' <summary>
    ''' Lazy fetch: a cached value is returned as is, and the server is asked only when loading is
    ''' enabled and nothing is cached. When the post throws, retstr keeps the cached Nothing, so the
    ''' next call tries again; an empty reply is cached and never refetched.
    ''' </summary>
    Public Function getMetadataFields() As String
        Log.WriteToLogExtra("Start getMetadataFields")
        Dim retstr As String = ""
        retstr = metaFields
        If LoadExtraMetaFields And metaFields Is Nothing Then
            Try
                retstr = toolkit.postData("command=outlook_get_metadata_fields", "")
            Catch e As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getMetadataFields (command=outlook_get_metadata_fields)")
            End Try
            metaFields = retstr
        End If
        getMetadataFields = retstr
        Log.WriteToLogExtra("Stop getMetadataFields")
    End Function

    ''' <summary>
    ''' Same caching as getMetadataFields, except that an empty result turns LoadMetaFieldsSentItems
    ''' off. Because VB treats Nothing as equal to "", a failed post also turns it off; the cache
    ''' then stays Nothing and later calls return Nothing without asking the server.
    ''' </summary>
    Public Function getSentItemMetadataFields() As String
        Log.WriteToLogExtra("Start getSentItemMetadataFields")
        Dim retstr As String = ""
        retstr = metaFieldsSentItems
        If LoadMetaFieldsSentItems And metaFieldsSentItems Is Nothing Then
            Try
                retstr = toolkit.postData("command=outlook_get_sent_item_metadata_fields", "")
            Catch e As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getSentItemMetadataFields (command=outlook_get_sent_item_metadata_fields)")
            End Try
            If retstr = "" Then
                LoadMetaFieldsSentItems = False
            End If
            metaFieldsSentItems = retstr
        End If
        getSentItemMetadataFields = retstr
        Log.WriteToLogExtra("Stop getSentItemMetadataFields")
    End Function

    ''' <summary>
    ''' Same lazy fetch-and-cache pattern as getMetadataFields, for the place-by-metadata fields; a
    ''' failed post leaves the cache empty so the next call retries.
    ''' </summary>
    Public Function getPlaceUsingMetadataFields() As String
        Log.WriteToLogExtra("Start getPlaceUsingMetadataFields")
        Dim retstr As String = ""
        retstr = metaFieldsPlaceBy
        If LoadMetaFieldsPlaceBy And metaFieldsPlaceBy Is Nothing Then
            Try
                retstr = toolkit.postData("command=outlook_place_using_metadata_fields", "")
            Catch e As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getPlaceUsingMetadataFields (command=outlook_place_using_metadata_fields)")
            End Try
            metaFieldsPlaceBy = retstr
        End If
        getPlaceUsingMetadataFields = retstr
        Log.WriteToLogExtra("Stop getPlaceUsingMetadataFields")
    End Function

    ''' <summary>
    ''' Same lazy pattern for the category list; LoadCategories defaults to True, so the first call
    ''' normally asks the server.
    ''' </summary>
    Public Function getCategoryList() As String
        Log.WriteToLogExtra("Start getCategoryList")
        Dim retstr As String = ""
        retstr = categoryList
        If LoadCategories And categoryList Is Nothing Then
            Try
                retstr = toolkit.postData("command=outlook_get_category_list", "")
            Catch e As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getCategoryList (command=outlook_get_category_list)")
            End Try
            categoryList = retstr
        End If
        getCategoryList = retstr
        Log.WriteToLogExtra("Stop getCategoryList")
    End Function

    ''' <summary>
    ''' The folder value goes into the query string unencoded. An empty reply, or a failed post
    ''' (Nothing compares equal to ""), becomes "allow".
    ''' </summary>
    Public Function checkFolderRights(ByVal folder As String) As String
        Log.WriteToLogExtra("Start checkFolderRights folder=" + folder)
        Dim retstr As String = ""
        Try
            retstr = toolkit.postData("command=outlook_checkrights_folder&folder=" + folder, "")
        Catch e As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.checkFolderRights (command=outlook_checkrights_folder)")
        End Try
        If retstr = "" Then
            retstr = "allow"
        End If
        checkFolderRights = retstr
        Log.WriteToLogExtra("Stop checkFolderRights")
    End Function

    ''' <summary>
    ''' Escapes only %, &amp; and + for use in a query string, with % first so the escapes added
    ''' later are not escaped again. Example: "a+b&amp;c%" becomes "a+b&amp;c%25", then
    ''' "a+b%26c%25", then "a%2Bb%26c%25".
    ''' </summary>
    Public Function encodeTheString(ByVal TheName As String) As String
        Log.WriteToLogExtra("Start encodeTheString")
        Dim encodedname As String = TheName.Replace("%", "%25").Replace("&", "%26")
        encodeTheString = encodedname.Replace("+", "%2B")
        Log.WriteToLogExtra("Stop encodeTheString")
    End Function

    ''' <summary>
    ''' Both titles are escaped with encodeTheString, while the folder value is sent as given; an
    ''' empty reply or a failed post yields "failed".
    ''' </summary>
    Public Function addDmsFolder(ByVal folder As String, ByVal shorttitle As String, ByVal longtitle As String) As String
        Log.WriteToLogExtra("Start addDmsFolder folder=" + folder)
        Dim retstr As String = ""
        shorttitle = encodeTheString(shorttitle)
        longtitle = encodeTheString(longtitle)
        Try
            retstr = toolkit.postData("command=outlook_addfolder&folder=" + folder + "&shorttitle=" + shorttitle + "&longtitle=" + longtitle, "")
        Catch e As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.addDmsFolder (command=outlook_addfolder)")
        End Try
        If retstr = "" Then
            retstr = "failed"
        End If
        addDmsFolder = retstr
        Log.WriteToLogExtra("Stop addDmsFolder")
    End Function

    ''' <summary>
    ''' Permanently removes instruction messages that colInspectors_NewInspector renamed and
    ''' deleted. It scans Deleted Items for notes with both the marker subject and the marker
    ''' recipient, then forces a collection to release the item wrappers. Any exception is logged
    ''' and stops the scan.
    ''' </summary>
    Private Sub cleanUpRecycleBin()
        Log.WriteToLogExtra("Start cleanUpRecycleBin")
        Try
            Dim DeletedItemsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Application.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Backwards by index: deleting an item shifts the ones after it.
            For i As Integer = DeletedItemsFolder.Items.Count To 1 Step -1
                Dim myItem As Object = DeletedItemsFolder.Items(i)
                If myItem.MessageClass = "IPM.Note" Then
                    If myItem.Subject.Equals("to be deleted") And myItem.To.Equals("OpenIMSInstructionFile") Then
                        Log.WriteToLog("cleanUpRecycleBin deleting " & myItem.EntryID)
                        myItem.Delete()
                    End If
                    myItem = Nothing
                End If
            Next
            GC.Collect()
        Catch ex As Exception
            Log.WriteToLog(ex)
        End Try
        Log.WriteToLogExtra("Stop cleanUpRecycleBin")
    End Sub

    ''' <summary>
    ''' Acts only in mail folders. Hiding writes "no" to the registry value that
    ''' explorer_FolderSwitch checks, so the panel stays hidden on later folder switches. Showing
    ''' reloads the panel data first and clears the value. Errors are ignored.
    ''' </summary>
    Public Sub TogglePanel()
        Dim activeExplorer As Outlook.Explorer
        activeExplorer = Application.ActiveExplorer
        Try
            If (activeExplorer.CurrentFolder.DefaultMessageClass = "IPM.Note") Then
                If taskpane.Visible Then
                    taskpane.Visible = False
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", "no", Microsoft.Win32.RegistryValueKind.String)
                Else
                    controlOpenIMSAdvanced.LoadData()
                    taskpane.Visible = True
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "OpenIMSPanelVisible", "", Microsoft.Win32.RegistryValueKind.String)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub TogglePanelOUD()
        MsgBox("1 taskpane=" + taskpane.Width.ToString + " uc=" + controlOpenIMSAdvanced.Width.ToString)
        If taskpane.Visible Then

            ' The width is saved on hide and restored on show; TryParse leaves 0 for a missing or
            ' non-numeric value, and the width is then left unchanged.
            If StorePanelWidth Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", taskpane.Width.ToString(), Microsoft.Win32.RegistryValueKind.String)
            End If

            taskpane.Visible = False
        Else
            If StorePanelWidth Then
                Dim cw As String
                cw = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "CustomWidthOpenIMSPanel", Nothing)
                Dim i As Integer
                Integer.TryParse(cw, i)
                If i > 0 Then
                    taskpane.Width = i
                End If
            End If
            taskpane.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the item open in the active inspector in the explorer, so ribbon actions that read
    ''' the explorer selection act on it. Only items with a non-empty EntryID are selected; any
    ''' failure is logged.
    ''' </summary>
    Public Sub handleSelectionCallsForRibbon()
        Try
            Dim objCurrentItem
            objCurrentItem = Application.ActiveInspector.CurrentItem
            If objCurrentItem.EntryID <> "" Then
                Application.ActiveExplorer.ClearSelection()
                Application.ActiveExplorer.AddToSelection(Application.ActiveInspector.CurrentItem)
            End If
        Catch ex As Exception
            Log.WriteToLog("handleSelectionCallsForRibbon exception: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When disableOutlookLogging is set, turns logging off and clears the log; otherwise only
    ''' notes that logging stays on.
    ''' </summary>
    Public Sub CheckLogging()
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
