' Connects Outlook's application, explorer, inspector, send and folder events to uploads into a
' document server. Startup creates the toolkit and runs the connection check, then builds the
' buttons and, when a panel mode is set, the task pane. Clicks and some events then go to
' ButtonClick or start toDMS worker threads through the toolkit. Mail addressed to the
' instruction-file marker is treated as a command: its body is stored in processedLinks and run
' once by an Instructions thread, and when the same body is seen again the message is deleted and
' removed from Deleted Items. The handlers share class state: the Allowed flags,
' IgnoreCommandbarsChanges, the panel mode and the cached server lists.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Drawing
Imports System.Windows.Forms
Imports Redemption

Public Class ThisAddIn

    Dim showOldStyleButtons As Boolean = False
    ''' <summary>
    ''' The NewInspector event of this collection drives colInspectors_NewInspector; because the
    ''' field is WithEvents, the handler follows whatever collection object is assigned to it.
    ''' </summary>
    Private WithEvents colInspectors As Outlook.Inspectors
    Private WithEvents InspectorItem As Outlook.MailItem
    Private WithEvents explorers As Outlook.Explorers
    Private WithEvents explorer As Outlook.Explorer
    Private WithEvents currentExplorer As Outlook.Explorer = Nothing
    ''' <summary>
    ''' Holds the instruction message the add-in has taken over, so mail_Open can cancel its opens.
    ''' It is reset to Nothing when any other item class is opened.
    ''' </summary>
    Private WithEvents mail As Outlook.MailItem
    ''' <summary>
    ''' Set to the opened item when its message class starts with IPM.Document, and cleared for
    ''' every other class.
    ''' </summary>
    Private WithEvents doc As Outlook.DocumentItem
    ''' <summary>
    ''' The FolderChange event of this collection feeds folders_FolderChange. It starts as the Inbox
    ''' subfolders, and explorer_BeforeItemPaste repoints it to the collection that holds the paste
    ''' target.
    ''' </summary>
    Private WithEvents folders As Outlook.Folders

    Private WithEvents buttonMailToDMS As Office.CommandBarButton
    Private buttonMailToDMSAllowed As Boolean = False
    Private WithEvents buttonMailToDMSIn As Office.CommandBarButton
    Private buttonMailToDMSInAllowed As Boolean = False
    Private WithEvents buttonOverwriteExistingdocument As Office.CommandBarButton
    Private buttonOverwriteExistingdocumentAllowed As Boolean = False
    Private WithEvents buttonAttachmentToDMS As Office.CommandBarButton
    Private buttonAttachmentToDMSAllowed As Boolean = False
    Private showButtonsInDetailView As Boolean = False


    Private WithEvents inspButtonMailToDMS As Office.CommandBarButton
    Private WithEvents inspButtonAttachmentToDMS As Office.CommandBarButton
    Private WithEvents inspButtonMailToDMSIn As Office.CommandBarButton
    Private WithEvents inspButtonAddAttachments As Office.CommandBarButton
    Private WithEvents inspButtonOverwriteExistingDocument As Office.CommandBarButton

    Private WithEvents ActiveExplorerCBars As Office.CommandBars
    Private commandbar As Office.CommandBar
    Private Control As Office.CommandBarControl
    Private ControlDirect As Office.CommandBarControl
    Private WithEvents ContextButton As Office.CommandBarButton
    Private WithEvents ContextButtonDirect As Office.CommandBarButton
    Private WithEvents ContextButtonAttachment As Office.CommandBarButton
    Private ControlAttachment As Office.CommandBarControl
    Private showAddAttachmentsButton As Boolean = False
    Private ignoreImageAttachments As Boolean = True
    Private ignoreStripAttachments As Boolean = False
    Private usePartialCasetree As Boolean = False
    Private processAttachments As Boolean = False
    Private retainSetCategory As Boolean = False
    Private disableLinkedFolders As Boolean = False
    Private forceHTMLBody As Boolean = False
    Public delayTimeTreeExpandeNode As Integer = 1000

    ''' <summary>
    ''' While True, ActiveExplorerCBars_OnUpdate returns at once. ChangingBar raises it around the
    ''' add-in's own context-menu edits, so those edits are ignored by the update handler.
    ''' </summary>
    Private IgnoreCommandbarsChanges As Boolean

    Private WithEvents currentSelection As Outlook.Selection

    ''' <summary>
    ''' Panel mode. The code checks for none, advanced, contact and advancedinv, and startup resets
    ''' it to none when the advanced panel loads no data.
    ''' </summary>
    Public panelToShow As String = "none"

    Dim ignoreServerCertificate As Boolean = False
    Dim skipEmailsWithoutAttachments As Boolean = False
    Dim addtowidth As Integer = 0
    Dim addtoheight As Integer = 0
    Dim sleepaftercopy As Integer = 0
    Public protocoltouse As String = "http://"
    ''' <summary>
    ''' Sender name last passed to loadContact. Selecting more mail from the same sender therefore
    ''' does not reload the contact panel.
    ''' </summary>
    Dim lastcontact As String = ""
    ''' <summary>
    ''' Result of the last LLConnectionCheck. application_ItemSend skips its prompt while this is
    ''' False.
    ''' </summary>
    Public connected As Boolean = False

    ''' <summary>
    ''' Read only when a context-menu control is first created, to set its visibility. A control
    ''' that already exists keeps the visibility it had.
    ''' </summary>
    Dim ContextButtonAllowed As Boolean = False
    Dim ContextButtonDirectAllowed As Boolean = False
    Dim ContextButtonAttachmentAllowed As Boolean = False

    ''' <summary>
    ''' When True, each outgoing IPM.Note triggers the filing prompt in application_ItemSend.
    ''' </summary>
    Dim SentEmailToSpecifiedFolder As Boolean = False
    ''' <summary>
    ''' Changed through enableButtons. While False, updatebuttonstatus disables all four explorer
    ''' buttons, whatever the selection.
    ''' </summary>
    Dim allowUploads As Boolean = True

    Public Log As New AddinLog
    ''' <summary>
    ''' Bodies of instruction messages already handed to an Instructions thread. Nothing here
    ''' removes entries, so a later sighting of the same body deletes the message instead of running
    ''' it again.
    ''' </summary>
    Dim processedLinks As New ArrayList

    ''' <summary>
    ''' Sorts each newly opened item by message class. Instruction mail is either run once or
    ''' discarded; other mail gets inspector buttons and then has its COM references released;
    ''' documents are remembered in doc. Returns at once when the toolkit's strDisableNewInspector
    ''' setting is yes.
    ''' </summary>
    Private Sub colInspectors_NewInspector(Inspector As Outlook.Inspector) Handles colInspectors.NewInspector

        If (toolkit.strDisableNewInspector.Equals("yes")) Then
            Exit Sub
        End If
        ' CurrentItem is late bound as Object, so MessageClass, To and Body are resolved at run
        ' time, and a member the item lacks throws.
        Dim item As Object = Inspector.CurrentItem

        Log.WriteToLog("Opened object (" + item.MessageClass + ")")
        If item.MessageClass = "IPM.Note" Then
            If item.To = "OpenIMSInstructionFile" Then
                Dim str As String = item.Body
                Log.WriteToLog("colInspectors_NewInspector processedLinks.Contains(str): " + processedLinks.Contains(str).ToString)
                ' A body seen before means its instructions already ran. The copy gets the marker
                ' subject, is saved and deleted, and then cleanUpRecycleBin purges it from Deleted
                ' Items by matching that subject and recipient.
                If (processedLinks.Contains(str)) Then
                    item.Subject = "to be deleted"
                    item.close(Outlook.OlInspectorClose.olSave)
                    item.delete()
                    item = Nothing

                    cleanUpRecycleBin()

                    Log.WriteToLog("colInspectors_NewInspector ignored and closed object")
                Else
                    ' The body is recorded before the thread starts, so a second inspector on the
                    ' same body takes the delete branch, even while the first is still being
                    ' processed.
                    processedLinks.Add(str)
                    Dim inst As New Instructions
                    Log.WriteToLog("colInspectors_NewInspector OpenIMSInstructionFile found: " + str.Trim)
                    Try
                        ' Subject and body are overwritten only after the original body has been
                        ' copied into str; reversing this would hand the placeholder text to
                        ' inst.init.
                        item.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                        item.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                        ' inst.init runs here on the event thread, and only the value it returns
                        ' is passed to startThread.
                        toolkit.startThread(inst.init(str, toolkit, item))
                        Log.WriteToLog("colInspectors_NewInspector thread added")
                    Catch ex As Exception
                        Log.WriteToLog("Exception #03 " + ex.Message + vbNewLine + ex.StackTrace)
                    End Try
                    ' Assigning mail lets mail_Open cancel any later open of this message while
                    ' mail still refers to it.
                    mail = item
                End If
            Else
                DoMakeButtonsInspector(Inspector)

                ' ReleaseComObject returns the reference count left on the runtime wrapper, and
                ' the code releases up to three times while that count stays above zero. Example:
                ' counts of 1 and then 0 stop after two calls; a wrapper with more than three
                ' references keeps the rest.
                Dim refCount As Integer = System.Runtime.InteropServices.Marshal.ReleaseComObject(item)
                If refCount > 0 Then
                    refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(item)
                    If refCount > 0 Then
                        refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(item)
                    End If
                End If
                ' Waits for any finalizers still queued, which may release further COM wrappers
                ' before the handler goes on.
                GC.WaitForPendingFinalizers()
            End If

            doc = Nothing
        ElseIf Left(item.MessageClass.ToString, 12) = "IPM.Document" Then
            mail = Nothing
            doc = item
        Else
            mail = Nothing
            doc = Nothing
        End If

        ' item may be Nothing or a released wrapper here, and then reading MessageClass throws.
        Try
            Log.WriteToLog("Closed object (" + item.MessageClass + ")")
        Catch exc As Exception
            Log.WriteToLog("Closed object")
        End Try
    End Sub

    Private Sub Application_Quit() Handles Application.Quit
        Log.WriteToLog("Plugin has quit")
    End Sub

    ''' <summary>
    ''' Succeeds only when both the settings check and the server round trip pass. On failure
    ''' MakeButtons runs again before False is returned, so the button set is rebuilt after every
    ''' failed check.
    ''' </summary>
    Public Function ConnectionCheck() As Boolean
        Dim connectionCheckRes As Boolean = False
        If toolkit.CheckSettings Then
            If LLConnectionCheck() = True Then
                connectionCheckRes = True
            End If
        End If
        If connectionCheckRes = True Then
            Log.WriteToLog("ConnectionCheck returned true")
            Return True
        Else
            Log.WriteToLog("ConnectionCheck returned false")
            MakeButtons()
            Return False
        End If
    End Function

    Public Function LLConnectionCheck() As Boolean

        Dim Result As String = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        If InStr(Result, "ok") = 0 Then
            protocoltouse = "https://"
            Result = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        End If
        ' The single tries above only pick the scheme; this postData reply alone decides the
        ' result and the connected flag.
        Result = toolkit.postData("command=outlook_get_clientbuttons", "")

        If InStr(Result, "ok") = 0 Then
            Log.WriteToLog("LLConnectionCheck returned false")
            connected = False
            Return False
        Else
            Log.WriteToLog("LLConnectionCheck returned true")
            connected = True
            Return True
        End If
    End Function
    ''' <summary>
    ''' One of two handlers bound to SelectionChange. This one refreshes the contact panel only in a
    ''' contact-capable mode while the panel's center area is visible, and it swallows any failure.
    ''' </summary>
    Public Sub explorer_SelectionChangeEvent() Handles explorer.SelectionChange
        If panelToShow = "advanced" Or panelToShow = "contact" Or panelToShow = "advancedinv" Then


            If controlOpenIMSAdvanced.PanelCenterSpec.Visible Then
                Try
                    getActiveItemAndLoadContact()
                Catch ex1 As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the first selected item through a Redemption SafeMailItem to get the sender's name and
    ''' address. loadContact is called only when the name differs from lastcontact. Example:
    ''' selecting two mails from the same sender one after the other loads the contact only for the
    ''' first.
    ''' </summary>
    Public Sub getActiveItemAndLoadContact()
        Dim subject As String = ""
        Dim sendername As String = ""
        Dim senderaddress As String = ""
        Try
            Dim activeExplorer = Me.Application.ActiveExplorer()
            Dim currentItem = activeExplorer.Selection.Item(1)
            Dim SelectedMail As SafeMailItem
            SelectedMail = CreateObject("Redemption.SafeMailItem")
            SelectedMail.Item = currentItem
            subject = currentItem.Subject

            sendername = SelectedMail.Sender.Name
            senderaddress = SelectedMail.Sender.Address


        Catch ex1 As Exception

        End Try
        If Not sendername = lastcontact Then
            controlOpenIMSAdvanced.loadContact(subject, sendername, senderaddress)
            lastcontact = sendername
        End If
    End Sub
    ''' <summary>
    ''' With no explorer window, only the active inspector's item is examined and an instruction
    ''' message is processed; no buttons or pane are built. Otherwise the connection check decides
    ''' whether buttons and the task pane are set up. Any exception is logged and shown, and closes
    ''' an open inspector without saving.
    ''' </summary>
    Private Sub Application_Startup() Handles Application.Startup
        Log.WriteToLog("Plugin has started")

        Try

            ' The toolkit is created first because every later step, the connection check
            ' included, goes through it.
            toolkit = New OpenIMSToolkit(Me)
            ' The Inbox subfolders give folders_FolderChange a collection to watch until a paste
            ' repoints it.
            folders = Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Folders

            If Application.ActiveExplorer Is Nothing Then

                Log.WriteToLog("Application_Startup: Application.ActiveExplorer Is Nothing")

                ' When ActiveInspector is also Nothing, reading CurrentItem throws and msgclass
                ' stays empty. The item then falls to the last branch, which clears both mail and
                ' doc.
                Dim item As New Object()
                Dim str As String
                Dim msgclass As String = ""
                Dim inst As Instructions
                Try
                    item = Application.ActiveInspector.CurrentItem
                    msgclass = item.MessageClass
                Catch exc As Exception
                    Log.WriteToLog("Error while starting plugin without quit: " + exc.Message)
                End Try

                If msgclass = "IPM.Note" Then
                    If item.To = "OpenIMSInstructionFile" Then
                        str = item.Body
                        Log.WriteToLog("Application_Startup processedLinks.Contains(str): " + processedLinks.Contains(str).ToString)
                        If (processedLinks.Contains(str)) Then
                            item.Subject = "to be deleted"
                            item.close(Outlook.OlInspectorClose.olSave)
                            item.delete()
                            item = Nothing

                            cleanUpRecycleBin()

                            Log.WriteToLog("Application_Startup ignored and closed object")
                        Else
                            processedLinks.Add(str)

                            inst = New Instructions
                            Log.WriteToLog("Application_Startup OpenIMSInstructionFile found: " + str.Trim)
                            Try
                                item.Subject = toolkit.ML("Bericht niet sluiten", "Do not close this message")
                                item.Body = toolkit.ML("OpenIMS is bezig met het toevoegen van de geselecteerde bijlagen.", "OpenIMS is adding the selected attachments")
                                toolkit.startThread(inst.init(str, toolkit, item))
                                mail.Close(Outlook.OlInspectorClose.olDiscard)
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile thread added")
                            Catch exc As Exception
                                Log.WriteToLog("Application_Startup OpenIMSInstructionFile Exception: " + exc.Message + exc.StackTrace)
                            End Try
                            mail = item
                        End If
                    Else
                        mail = Nothing
                    End If
                    doc = Nothing
                Else
                    mail = Nothing
                    doc = Nothing
                End If
                item = Nothing
                Exit Sub
            End If

            ' A failed check has already rebuilt the buttons inside ConnectionCheck, so startup
            ' stops here.
            If ConnectionCheck() = False Then
                Exit Sub
            Else

                MakeButtons()

                If Not panelToShow = "none" Then
                    ' The contact and advancedinv modes always get a visible pane after the
                    ' current sender is loaded. Advanced and any other mode load data first.
                    controlOpenIMSAdvanced = New UserControlOpenIMSAdvanced(toolkit, Me, panelToShow)
                    If panelToShow = "contact" Or panelToShow = "advancedinv" Then

                        getActiveItemAndLoadContact()

                        taskpane = Me.CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                        taskpane.Visible = True
                    Else
                        controlOpenIMSAdvanced.LoadData()
                        ' Example: advanced with no data adds the pane here, then the check below
                        ' sets panelToShow to none. Advanced with data skips this and adds the
                        ' pane below. Any other mode without data gets no pane and is reset to
                        ' none.
                        If controlOpenIMSAdvanced.hasData = False And panelToShow = "advanced" Then
                            taskpane = Me.CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                            taskpane.Visible = True
                        End If
                        If (controlOpenIMSAdvanced.hasData) Then
                            taskpane = Me.CustomTaskPanes.Add(controlOpenIMSAdvanced, "OpenIMS")
                            taskpane.Visible = True
                        Else
                            panelToShow = "none"
                        End If

                    End If
                End If

            End If

        Catch exc As Exception
            Log.WriteToLog("Error while starting plugin: " + exc.Message)
            MsgBox(exc.Message, vbCritical, "OpenIMS Outlook integratie")
            If Me.Application.ActiveInspector IsNot Nothing Then Me.Application.ActiveInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
        End Try

    End Sub

    Private openimsribbon As RibbonOpenIMS
    ''' <summary>
    ''' The Office runtime calls this to get the ribbon object, and the instance is also kept in a
    ''' field.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Office.IRibbonExtensibility
        openimsribbon = New RibbonOpenIMS(Me)
        Return openimsribbon
    End Function

    ''' <summary>
    ''' Makes the inspector's item the explorer selection, so ButtonClick, which reads
    ''' ActiveExplorer.Selection, acts on the open message. If this fails, the old selection stays.
    ''' </summary>
    Private Sub InspectorButtonClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        Try
            Application.ActiveExplorer.ClearSelection()
            Application.ActiveExplorer.AddToSelection(Application.ActiveInspector.CurrentItem)
        Catch exc As Exception

        End Try
        ButtonClick(ctrl, Cancel)
    End Sub

    ''' <summary>
    ''' Picks the action by comparing the clicked control's Tag with the explorer and inspector
    ''' button tags, so each pair of buttons shares one branch. Every action reads
    ''' ActiveExplorer.Selection. The mail buttons pass 2 to getThread and the attachment buttons
    ''' pass 1.
    ''' </summary>
    Private Sub ButtonClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean)
        If Not ConnectionCheck() Then
            Exit Sub
        End If

        Dim inspButtonMailToDMS_tag As String = ""
        Dim inspButtonAttachmentToDMS_tag As String = ""
        Dim inspButtonOverwriteExistingDocument_tag As String = ""
        Dim inspButtonMailToDMSIn_tag As String = ""
        Dim inspButtonAddAttachments_tag As String = ""

        ' The inspector buttons exist only after an inspector has been opened. Until then reading
        ' their tags throws, and the local tags not yet read stay empty.
        Try
            inspButtonMailToDMS_tag = inspButtonMailToDMS.Tag
            inspButtonAttachmentToDMS_tag = inspButtonAttachmentToDMS.Tag
            inspButtonOverwriteExistingDocument_tag = inspButtonOverwriteExistingDocument.Tag
            inspButtonMailToDMSIn_tag = inspButtonMailToDMSIn.Tag
            inspButtonAddAttachments_tag = inspButtonAddAttachments.Tag
        Catch exc As Exception
            Log.WriteToLog("Inspectorbuttons not defined yet")
        End Try

        Log.WriteToLog("Button with tag " + ctrl.Tag + " was clicked in ThisAddIn.ButtonClick")

        If ctrl.Tag = buttonMailToDMS.Tag Or ctrl.Tag = inspButtonMailToDMS_tag Then
            Try
                Dim ttd As New toDMS
                toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
            Catch exc1 As Exception

            End Try
        ElseIf ctrl.Tag = buttonAttachmentToDMS.Tag Or ctrl.Tag = inspButtonAttachmentToDMS_tag Then
            Try
                Dim ttd As New toDMS
                toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
            Catch exc1 As Exception

            End Try
        ElseIf ctrl.Tag = buttonOverwriteExistingdocument.Tag Or ctrl.Tag = inspButtonOverwriteExistingDocument_tag Then
            Try
                ' The user first picks an attachment or a mail, then a location. An attachment
                ' choice is checked before a mail choice. A chosen file is passed as the third
                ' argument with an empty folder, and a chosen folder as the second argument with
                ' an empty file.
                Dim attachSelect As New AttachmentSelect(toolkit)
                attachSelect.setEmails(Application.ActiveExplorer.Selection)
                attachSelect.ShowDialog()
                If attachSelect.resultattachment IsNot Nothing Then

                    Dim il As New IntelligentLocation(toolkit, attachSelect.resultattachment, Me)
                    il.ShowDialog()
                    ' Comparing a String with Nothing treats Nothing as an empty string, so an
                    ' empty retfile falls through to the folder check.
                    If il.retfile <> Nothing Then
                        Dim ttd As New toDMS
                        toolkit.startThread(ttd.getThread(attachSelect.resultattachment, "", il.retfile, toolkit))
                    ElseIf il.retfolder <> Nothing Then
                        Dim ttd As New toDMS
                        toolkit.startThread(ttd.getThread(attachSelect.resultattachment, il.retfolder, "", toolkit))
                    End If

                ElseIf attachSelect.resultemail IsNot Nothing Then


                    Dim il As New IntelligentLocation(toolkit, attachSelect.resultemail, Me)
                    il.ShowDialog()
                    If il.retfile <> Nothing Then
                        Dim ttd As New toDMS
                        toolkit.startThread(ttd.getThread(attachSelect.resultemail, "", il.retfile, toolkit))
                    ElseIf il.retfolder <> Nothing Then
                        Dim ttd As New toDMS
                        toolkit.startThread(ttd.getThread(attachSelect.resultemail, il.retfolder, "", toolkit))
                    End If

                End If
            Catch ex2 As Exception
                MsgBox(ex2.Message + ex2.StackTrace)
            End Try
        ElseIf ctrl.Tag = buttonMailToDMSIn.Tag Or ctrl.Tag = inspButtonMailToDMSIn_tag Then

            ' If refreshing the recent folders fails, the error is shown and rethrown, and the
            ' outer catch closes the form, so it is not left open after a failed refresh.
            Dim destfolderform As DestinationFolder = toolkit.getDestFolder

            destfolderform.addin = Me


            Try
                Try
                    destfolderform.updaterecentfolders2()
                Catch exc As Exception
                    MsgBox(exc.Message)
                    Throw exc
                End Try
                destfolderform.Show()
                ' The selection is passed after Show, so the form is already visible when it gets
                ' the mails.
                destfolderform.setSelection(Application.ActiveExplorer.Selection)
            Catch exc As Exception
                destfolderform.Close()
            End Try
        ElseIf ctrl.Tag = inspButtonAddAttachments_tag Then
            Try
                Dim NewAttachments As AddAttachments = toolkit.getAddAttach
                Try
                    NewAttachments.Show()
                Catch exc As Exception
                    Log.WriteToLog("Exception showing AddAttchments")
                End Try
            Catch exc As Exception
                Log.WriteToLog("Exception initializing AddAttachments")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Cancels every open of the item held in mail, so opening it again does nothing while the
    ''' field refers to it.
    ''' </summary>
    Private Sub mail_Open(ByRef Cancel As Boolean) Handles mail.Open
        Cancel = True
    End Sub

    ''' <summary>
    ''' Removes the add-in's explorer command bar, looked up by the name of the bar held in
    ''' commandbar.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        Log.WriteToLog("ThisAddin.ThisAddin_Shutdown was called")
        Application.ActiveExplorer.CommandBars(commandbar.Name).Delete()
    End Sub

    ''' <summary>
    ''' Runs whenever Office refreshes the command bars. It adds or refreshes the context-menu
    ''' buttons when the selection counts mails or attachments, and hides them otherwise. Hiding
    ''' goes through the last controls found, so an error raised before any control exists is
    ''' ignored.
    ''' </summary>
    Private Sub ActiveExplorerCBars_OnUpdate() Handles ActiveExplorerCBars.OnUpdate

        Dim ContextMenu As Office.CommandBar = Nothing
        If IgnoreCommandbarsChanges Then
            Exit Sub
        End If
        Try
            ' Indexing by a bar name that does not exist throws, which leaves ContextMenu as
            ' Nothing and ends the handler.
            ContextMenu = ActiveExplorerCBars("Context Menu")
        Catch exc As Exception

        End Try

        If ContextMenu Is Nothing Then Exit Sub

        ' aantalItems with False gives the count for the two mail buttons, and with True the count
        ' for the attachment button.
        Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, False)
        If aantal > 0 Then
            AddContextButton(ContextMenu, aantal, "email")
            AddContextButton(ContextMenu, aantal, "emaildirect")
        Else
            Try
                Control.Visible = False
                ControlDirect.Visible = False
            Catch exc As Exception

            End Try
        End If

        Dim aantalAttachments As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, True)
        If aantalAttachments > 0 Then
            AddContextButton(ContextMenu, aantalAttachments, "attachment")
        Else
            Try
                ControlAttachment.Visible = False
            Catch exc As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks up the control by its tag and creates it only when it is absent. A control that is
    ''' found only gets Priority 1 again and keeps its caption and visibility. Creation is wrapped
    ''' in ChangingBar calls, which lift the bar's no-customize protection and mute the update
    ''' handler during the edit.
    ''' </summary>
    Private Sub AddContextButton(ContextMenu As Office.CommandBar, ByVal aantal As Integer, ByVal type As String)

        If type = "email" Then
            Control = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMS")
            If Control Is Nothing Then
                ChangingBar(ContextMenu, False)
                Try
                    ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMS").Delete()
                Catch exc As Exception

                End Try

                Control = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton)
                Control.BeginGroup = True
                Control.Tag = "contextMailToDMS"


                ' Caption and tooltip are set only at creation, so they keep the count of the
                ' selection that created the control. Example: a control created for 3 mails still
                ' names 3 after the selection drops to 2.
                If aantal > 1 Then
                    Control.Caption = toolkit.ML("Plaats e-mails in DMS ", "Copy e-mail to DMS")
                    Control.TooltipText = toolkit.ML("Plaats de " & aantal & " geselecteerde e-mails in het DMS", "Copy the " & aantal & " selected e-mails to DMS")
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
                ' Assigning the WithEvents field binds ContextButton_Click to this control.
                ContextButton = Control

                ContextButton.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButton.Picture = getImage()

            Else
                Control.Priority = 1
            End If
        ElseIf type = "emaildirect" Then
            ControlDirect = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMSIn")
            If ControlDirect Is Nothing Then
                ChangingBar(ContextMenu, False)
                Try
                    ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextMailToDMSIn").Delete()
                Catch exc As Exception

                End Try

                ControlDirect = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton)
                ControlDirect.Tag = "contextMailToDMSIn"


                If aantal > 1 Then
                    ControlDirect.Caption = toolkit.ML("Plaats e-mails rechtstreels in DMS ", "Copy directly e-mail to DMS")
                    ControlDirect.TooltipText = toolkit.ML("Plaats de " & aantal & " geselecteerde e-mails rechtstreeks in het DMS", "Copy the " & aantal & " selected e-mails directly to DMS")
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
                ContextButtonDirect.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonDirect.Picture = getImage()

            Else
                ControlDirect.Priority = 1
            End If

        ElseIf type = "attachment" Then
            ControlAttachment = ContextMenu.FindControl(Office.MsoControlType.msoControlButton, , "contextAttachmentToDMS")
            If ControlAttachment Is Nothing Then
                ChangingBar(ContextMenu, False)

                ControlAttachment = ContextMenu.Controls.Add(Office.MsoControlType.msoControlButton)

                ControlAttachment.Tag = "contextAttachmentToDMS"


                If aantal > 1 Then
                    ControlAttachment.Caption = toolkit.ML("Plaats bijlagen in DMS", "Copy " & aantal & " attachments to DMS")
                    ControlAttachment.TooltipText = toolkit.ML("Plaats de " & aantal & " geselecteerde e-mails in het DMS", "Copy the " & aantal & " selected e-mails to DMS")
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
                ContextButtonAttachment.Style = Microsoft.Office.Core.MsoButtonStyle.msoButtonIconAndCaption
                ContextButtonAttachment.Picture = getImage()
            Else
                ControlAttachment.Priority = 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' State that ChangingBar carries between its two calls. The calls must come in pairs on the
    ''' same bar, first with Restore False and then with True.
    ''' </summary>
    Dim CommandbarProtection As Boolean
    Dim PreviousIgnoreCommandbarsChanges As Boolean

    ''' <summary>
    ''' With Restore False, it saves IgnoreCommandbarsChanges, sets it to True, and clears
    ''' msoBarNoCustomize if that bit is set. With Restore True, it puts back the saved flag and
    ''' sets the bit again only if it had been set. Example: a bar protected against both
    ''' customizing and moving loses only the customizing bit during the edit and gets it back
    ''' afterwards.
    ''' </summary>
    Private Sub ChangingBar(ByVal bar As Office.CommandBar, ByVal Restore As Boolean)
        If Restore Then
            IgnoreCommandbarsChanges = PreviousIgnoreCommandbarsChanges
            If CommandbarProtection Then
                bar.Protection = bar.Protection Or Office.MsoBarProtection.msoBarNoCustomize
            End If
        Else
            PreviousIgnoreCommandbarsChanges = IgnoreCommandbarsChanges
            IgnoreCommandbarsChanges = True
            ' And gives a nonzero integer when the bit is set, which converts to True.
            CommandbarProtection = bar.Protection And Office.MsoBarProtection.msoBarNoCustomize
            If CommandbarProtection Then
                bar.Protection = bar.Protection And Not Office.MsoBarProtection.msoBarNoCustomize
            End If
        End If
    End Sub


    ''' <summary>
    ''' Does what the mail branch of ButtonClick does, but without its connection check.
    ''' </summary>
    Private Sub ContextButton_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButton.Click
        Try
            Dim ttd As New toDMS
            toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 2, toolkit))
        Catch exc1 As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Passes the explorer button to ButtonClick so that its tag selects the branch that opens the
    ''' destination-folder form.
    ''' </summary>
    Private Sub ContextButtonDirect_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonDirect.Click
        MsgBox("direct context button clicked")
        ButtonClick(buttonMailToDMSIn, False)
    End Sub

    ''' <summary>
    ''' Attachment upload in mode 1, with no connection check.
    ''' </summary>
    Private Sub ContextButtonAttachment_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles ContextButtonAttachment.Click
        Try
            Dim ttd As New toDMS
            toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 1, toolkit))
        Catch exc1 As Exception

        End Try
    End Sub


    ''' <summary>
    ''' The second SelectionChange handler. It refreshes the explorer buttons unless the toolkit's
    ''' strLastMinuteItemCheck setting is yes.
    ''' </summary>
    Private Sub explorer_SelectionChange() Handles explorer.SelectionChange

        Dim expl As Outlook.Explorer = Application.ActiveExplorer

        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
    End Sub

    ''' <summary>
    ''' Shows the task pane only while the reading pane is visible in the folder just opened, then
    ''' refreshes the buttons under the same setting as for selection changes.
    ''' </summary>
    Private Sub explorer_FolderSwitch() Handles explorer.FolderSwitch

        If Not panelToShow = "none" Then
            Dim expl As Outlook.Explorer = Application.ActiveExplorer
            If expl.IsPaneVisible(Outlook.OlPane.olPreview) Then
                If Not taskpane.Visible Then
                    taskpane.Visible = True
                End If
            Else
                If taskpane.Visible Then
                    taskpane.Visible = False
                End If
            End If
        End If

        If Not toolkit.strLastMinuteItemCheck.Equals("yes") Then
            updatebuttonstatus()
        End If
    End Sub

    ''' <summary>
    ''' Offers to file each outgoing mail when sent-mail filing is on, inspectors are not disabled
    ''' and the last check reached the server. It runs a new ConnectionCheck and skips items that
    ''' are not IPM.Note. The send is never cancelled here; the form only receives the item.
    ''' </summary>
    Private Sub application_ItemSend(ByVal Item As Object, ByRef cancel As Boolean) Handles application.ItemSend
        If Not toolkit.strDisableNewInspector.Equals("yes") And SentEmailToSpecifiedFolder Then
            If Not connected Then
                Exit Sub
            End If
            Dim destfolderform As DestinationFolder = toolkit.getDestFolder
            If ConnectionCheck() = False Then
                Exit Sub
            End If
            If Item.MessageClass <> "IPM.Note" Then Exit Sub

            destfolderform.addin = Me

            ' Answering No lets the mail go without filing it.
            Dim answer = MsgBox(toolkit.ML("Deze e-mail in het DMS plaatsen?", "Put this e-mail in the DMS?"), MsgBoxStyle.YesNo, toolkit.ML("OpenIMS Outlook registratie", "OpenIMS Outlook registration"))
            If answer = MsgBoxResult.Yes Then
                Try

                    Try
                        destfolderform.updaterecentfolders2()
                    Catch exc As Exception
                        MsgBox(exc.Message)
                        Throw exc
                    End Try
                    destfolderform.setEmail(Item)
                    destfolderform.Show()
                Catch exc As Exception
                    destfolderform.Close()
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Enables the three mail buttons when the selection counts at least one item and uploads are
    ''' allowed, and the attachment button the same way, using the attachment count. Example: counts
    ''' of 1 with False and 0 with True enable the three mail buttons and disable the attachment
    ''' button.
    ''' </summary>
    Private Sub updatebuttonstatus()
        Dim aantal As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, False)


        If aantal > 0 And allowUploads = True Then
            buttonMailToDMS.Enabled = True
            buttonMailToDMSIn.Enabled = True
            buttonOverwriteExistingdocument.Enabled = True
        Else
            buttonMailToDMSIn.Enabled = False
            buttonMailToDMS.Enabled = False
            buttonOverwriteExistingdocument.Enabled = False
        End If

        Dim aantalAttachments As Integer = toolkit.aantalItems(Application.ActiveExplorer.Selection, True)
        If aantalAttachments > 0 And allowUploads = True Then
            buttonAttachmentToDMS.Enabled = True
        Else
            buttonAttachmentToDMS.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Sets allowUploads, which updatebuttonstatus reads on the next selection or folder change,
    ''' but applies it at once only to the direct-upload button.
    ''' </summary>
    Public Sub enableButtons(b As Boolean)
        allowUploads = b
        buttonMailToDMSIn.Enabled = b
    End Sub

    ''' <summary>
    ''' Turns the embedded icon resource into the IPictureDisp that a CommandBarButton's Picture
    ''' needs, using an ImageList to get an Image from the Icon. On failure it shows the error and
    ''' returns Nothing.
    ''' </summary>
    Private Function getImage() As stdole.IPictureDisp
        Dim picture As stdole.IPictureDisp = Nothing
        Try
            Dim imageObject As System.Drawing.Icon = My.Resources.save_outlook3

            Dim imglist As New ImageList
            imglist.Images.Add(imageObject)

            picture = ConvertImage.Convert(imglist.Images(0))

        Catch exc As Exception
            MessageBox.Show(exc.Message)
        End Try
        Return picture
    End Function

    ''' <summary>
    ''' Records the paste target and watches the folder collection that contains it, so the
    ''' FolderChange that follows can be matched to this paste.
    ''' </summary>
    Private Sub explorer_BeforeItemPaste(ByRef ClipboardContent As Object, Target As Outlook.MAPIFolder, ByRef Cancel As Boolean) Handles explorer.BeforeItemPaste
        folders = Target.Parent.Folders
        currentChangedFolder = Target
    End Sub

    ''' <summary>
    ''' Starts a mode-3 upload of the current selection when the changed folder is the last paste
    ''' target and its WebViewURL starts with the scheme checked below, unless linked folders are
    ''' disabled. Any exception is swallowed.
    ''' </summary>
    Private Sub folders_FolderChange(ByVal Folder As Outlook.MAPIFolder) Handles folders.FolderChange
        Try
            If Not disableLinkedFolders Then

                If currentChangedFolder.EntryID = Folder.EntryID And Left(Folder.WebViewURL, 10) = "openims://" Then

                    Dim ttd As New toDMS
                    ttd.folder = Folder
                    ttd.addin = Me
                    toolkit.startThread(ttd.getThread(Application.ActiveExplorer.Selection, 3, toolkit))

                Else

                    Exit Sub
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Cache for getMetadataFields; Nothing means no fetch has been made yet.
    ''' </summary>
    Dim metaFields As String
    Public LoadExtraMetaFields As Boolean = False
    Dim LoadCategories As Boolean = True
    ''' <summary>
    ''' Fetches the metadata field list once, when LoadExtraMetaFields is on, and caches the reply.
    ''' After a failed request the empty string is cached too, so later calls return it without a
    ''' new request. With the flag off, the method returns the cache unchanged.
    ''' </summary>
    Public Function getMetadataFields() As String
        Dim Strout As String = ""
        Strout = metaFields
        If LoadExtraMetaFields And metaFields Is Nothing Then
            Try
                Strout = toolkit.postData("command=outlook_get_metadata_fields", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getMetadataFields (command=outlook_get_metadata_fields)")
            End Try
            metaFields = Strout
        End If
        Return Strout
    End Function
    Dim categoryList As String
    ''' <summary>
    ''' Works the same way as getMetadataFields, but is gated by LoadCategories, which starts True,
    ''' and uses its own cache.
    ''' </summary>
    Public Function getCategoryList() As String
        Dim Strout As String = ""
        Strout = categoryList
        If LoadCategories And categoryList Is Nothing Then
            Try
                Strout = toolkit.postData("command=outlook_get_category_list", "")
            Catch ex As Exception
                Log.WriteToLog("Exception during toolkit.postData in ThisAddin.getCategoryList (command=outlook_get_category_list)")
            End Try
            categoryList = Strout
        End If
        Return Strout
    End Function
    ''' <summary>
    ''' Asks the server for the rights on a folder. An empty reply and a failed request both become
    ''' allow.
    ''' </summary>
    Public Function checkFolderRights(folder As String) As String
        Dim Strout As String = ""

        Try
            Strout = toolkit.postData("command=outlook_checkrights_folder&folder=" + folder, "")
        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.checkFolderRights (command=outlook_checkrights_folder)")
        End Try
        If Strout = "" Then Strout = "allow"
        Return Strout
    End Function

    ''' <summary>
    ''' Only %, &amp; and + are escaped and every other character passes through unchanged. For
    ''' example, "R&amp;D + Co" becomes "R%26D %2B Co".
    ''' </summary>
    Public Function encodeTheString(TheName As String) As String
        ' The % sign is replaced first; doing it after the & sign would turn the %26 just written
        ' into %2526.
        Dim encodedname As String = TheName.Replace("%", "%25").Replace("&", "%26")
        Return encodedname.Replace("+", "%2B")
    End Function

    ''' <summary>
    ''' Posts an add-folder request with both titles escaped by encodeTheString, so an &amp; or + in
    ''' a title cannot split or change the form fields. Example: the title A&amp;B is sent as A%26B.
    ''' An empty reply or a failed request returns failed.
    ''' </summary>
    Public Function addDmsFolder(folder As String, shorttitle As String, longtitle As String) As String
        Dim Strout As String = ""

        shorttitle = encodeTheString(shorttitle)
        longtitle = encodeTheString(longtitle)

        Try
            Strout = toolkit.postData("command=outlook_addfolder&folder=" + folder + "&shorttitle=" + shorttitle + "&longtitle=" + longtitle, "")
        Catch ex As Exception
            Log.WriteToLog("Exception during toolkit.postData in ThisAddin.addDmsFolder (command=outlook_addfolder)")
        End Try
        If Strout = "" Then Strout = "failed"
        Return Strout
    End Function

    ''' <summary>
    ''' Permanently removes deleted instruction messages: IPM.Note items in Deleted Items with the
    ''' marker subject and marker recipient that the duplicate branches set before deleting. Any
    ''' error is logged and ends the sweep.
    ''' </summary>
    Private Sub cleanUpRecycleBin()
        Try
            Dim delFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Application.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Backwards by index: deleting an item shifts the ones after it.
            For i As Integer = delFolder.Items.Count To 1 Step -1
                Dim item As Object = delFolder.Items(i)
                If item.MessageClass = "IPM.Note" Then
                    If item.Subject.Equals("to be deleted") And item.To.Equals("OpenIMSInstructionFile") Then
                        Log.WriteToLog("cleanUpRecycleBin deleting " & item.EntryID)
                        item.Delete()
                    End If
                    item = Nothing
                End If
            Next
            ' Prompts the runtime to collect the COM wrappers of the items walked in the loop.
            GC.Collect()
        Catch ex As Exception
            Log.WriteToLog(ex)
        End Try
    End Sub

End Class
