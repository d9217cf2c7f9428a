<System.Runtime.InteropServices.ComVisible(True)> _
Partial Public Class RibbonOpenIMS
    Implements Microsoft.Office.Core.IRibbonExtensibility
    ' create references for in the class for ribbon, connected, log and toolkit

    Private ribbon As Microsoft.Office.Core.IRibbonUI
    ''' <summary>
    ''' Set only by RibbonConnectionCheck. While it is False, GetCustomUI hands Office no ribbon
    ''' XML, and IsConnected reports the same value to callers.
    ''' </summary>
    Private connected As Boolean = False
    Private Log As New AddinLog
    ''' <summary>
    ''' Created in the constructor before MakeButtonsForRibbon runs, because that method and
    ''' RibbonConnectionCheck need it for CheckSettings and the server posts.
    ''' </summary>
    Public toolkit As OpenIMSToolkit
    Public addin As ThisAddIn

    'generic 
    Public LinkToDms As String = ""
    ''' <summary>
    ''' Each ShowX flag is the current visibility that the matching Visible callback returns. Each
    ''' ShowXAllowed flag records that the server response named that feature. MakeButtonsForRibbon
    ''' sets a pair to True together, and ToggleButtons later rebuilds the ShowX flags from the
    ''' Allowed ones.
    ''' </summary>
    Public ShowMailToDms As Boolean = False
    Public ShowLinkToDms As Boolean = False
    Public ShowToggleOpenIMSPanel As Boolean = False
    Public ShowAttachmentsToDms As Boolean = False
    Public ShowOverwriteExistingDocument As Boolean = False
    Public ShowMailToDmsIn As Boolean = False
    ''' <summary>
    ''' MakeButtonsForRibbon never sets this flag. Only ToggleButtons("edit") can switch it on, and
    ''' only when ShowButtonsInDetailView and ShowAddAttachmentsAllowed are both True.
    ''' </summary>
    Public ShowAddAttachments As Boolean = False
    Public ShowMailToDmsAllowed As Boolean = False
    Public ShowLinkToDmsAllowed As Boolean = False
    Public ShowToggleOpenIMSPanelAllowed As Boolean = False
    Public ShowAttachmentsToDmsAllowed As Boolean = False
    Public ShowOverwriteExistingDocumentAllowed As Boolean = False
    Public ShowMailToDmsInAllowed As Boolean = False
    Public ShowAddAttachmentsAllowed As Boolean = False
    ''' <summary>
    ''' When this is False, ToggleButtons("detail") hides the four mail and attachment buttons, and
    ''' ToggleButtons("edit") leaves ShowAddAttachments unchanged.
    ''' </summary>
    Public ShowButtonsInDetailView As Boolean = False
    ''' <summary>
    ''' GetCustomUI fills these from addin.ServerSettings. An empty value means the default
    ''' placement: the built-in Add-ins tab and the group label "OpenIMS".
    ''' </summary>
    Public useCustomTabForButtons As String = ""
    Public useCustomGroupForButtons As String = ""

    ''' <summary>
    ''' Holds the raw outlook_get_clientbuttons response that MakeButtonsForRibbon stores. It stays
    ''' unset when the settings check or the connection check fails.
    ''' </summary>
    Public ServerSettings As String

    Public Sub New(ByVal addin As ThisAddIn)
        ' create links between this and the addin, add toolkit 
        ' and add buttons to the ribbon

        Log.WriteToLogExtra("RibbonOpenIMS: Start new")
        Me.addin = addin

        ' The order matters. The toolkit must exist before MakeButtonsForRibbon uses it, and
        ' MakeButtonsForRibbon may set addin.disableOutlookLogging, which CheckLoggingRibbon then
        ' reads.
        toolkit = New OpenIMSToolkit(Me.addin)

        MakeButtonsForRibbon()
        CheckLoggingRibbon()
        Log.WriteToLogExtra("RibbonOpenIMS: Stop new")
    End Sub

    Public Function IsConnected() As Boolean
        ' Returns the result of the most recent RibbonConnectionCheck, or False if no check has
        ' succeeded.
        Return connected
    End Function
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' called on start and provides the ribbon with the latest definition

        Log.WriteToLogExtra("RibbonOpenIMS: Start GetCustomUI")
        ' connected was already decided by the constructor's call to MakeButtonsForRibbon, so a
        ' failed server check at startup means Office receives Nothing and shows no custom
        ' controls.
        If connected = True Then
            Try
                ' check if custom tab is used and if so, change the xml
                If InStr(addin.ServerSettings, "openimstabname:") <> 0 Then
                    ' The offset 15 is the length of "openimstabname:", and the value runs to the
                    ' next colon. For example, "x;openimstabname:Docs:y" gives "Docs". If no colon
                    ' follows, Mid receives a negative length and throws, and the Catch below
                    ' returns Nothing.
                    useCustomTabForButtons = Mid(addin.ServerSettings, InStr(addin.ServerSettings, "openimstabname:") + 15)
                    useCustomTabForButtons = Mid(useCustomTabForButtons, 1, InStr(useCustomTabForButtons, ":") - 1)
                End If
                ' check if custom group is used and if so, change the xml
                If InStr(addin.ServerSettings, "openimsgroupname:") <> 0 Then
                    ' This works the same way with offset 17, the length of "openimsgroupname:".
                    ' For example, "openimsgroupname:Archive:" gives "Archive".
                    useCustomGroupForButtons = Mid(addin.ServerSettings, InStr(addin.ServerSettings, "openimsgroupname:") + 17)
                    useCustomGroupForButtons = Mid(useCustomGroupForButtons, 1, InStr(useCustomGroupForButtons, ":") - 1)
                End If

                ' If no resource matches, the result is Nothing, the first Replace throws, and the
                ' Catch turns that into no ribbon.
                Dim SpecificRibbon As String = GetResourceText("Outlook_Integration2010.RibbonOpenIMS.xml")

                If useCustomTabForButtons = "" Then
                    ' Turns the custom tab id into the built-in Add-ins tab, so the group appears
                    ' there instead of on its own tab.
                    SpecificRibbon = SpecificRibbon.Replace("id=""openimstab", "idMso=""TabAddIns")
                ElseIf useCustomTabForButtons = "TabMail" Then
                    ' The value "TabMail" places the group on the built-in tab that fits the
                    ' window. Read and compose inspectors get their own message tabs, and every
                    ' other ribbonID, such as the main explorer, gets TabMail.
                    If ribbonID = "Microsoft.Outlook.Mail.Read" Then
                        SpecificRibbon = SpecificRibbon.Replace("id=""openimstab", "idMso=""TabReadMessage")
                    ElseIf ribbonID = "Microsoft.Outlook.Mail.Compose" Then
                        SpecificRibbon = SpecificRibbon.Replace("id=""openimstab", "idMso=""TabNewMailMessage")
                    Else
                        SpecificRibbon = SpecificRibbon.Replace("id=""openimstab", "idMso=""TabMail")
                    End If
                Else
                    ' Any other name creates a custom tab that carries that name. With "Docs",
                    ' every occurrence of openimstab becomes Docstab" label="Docs, so an attribute
                    ' written as id="openimstab" becomes a new id plus a label attribute.
                    SpecificRibbon = SpecificRibbon.Replace("openimstab", useCustomTabForButtons & "tab"" label=""" & useCustomTabForButtons)
                End If


                If useCustomGroupForButtons = "" Then
                    SpecificRibbon = SpecificRibbon.Replace("[[[groupnameopenims]]]", "OpenIMS")
                Else
                    SpecificRibbon = SpecificRibbon.Replace("[[[groupnameopenims]]]", useCustomGroupForButtons)
                End If

                ' Each [[[...]]] placeholder in the resource XML is replaced by whatever
                ' toolkit.ML returns for the given Dutch and English pair.
                SpecificRibbon = SpecificRibbon.Replace("[[[mailtodms]]]", toolkit.ML("Plaats e-mail in DMS", "Copy e-mail to DMS"))
                SpecificRibbon = SpecificRibbon.Replace("[[[linktodms]]]", toolkit.ML("Ga naar DMS", "Go to DMS"))
                SpecificRibbon = SpecificRibbon.Replace("[[[attachmentstodms]]]", toolkit.ML("Plaats bijlagen in DMS", "Copy attachments to DMS"))
                SpecificRibbon = SpecificRibbon.Replace("[[[overwriteexistingdocument]]]", toolkit.ML("Plaats nieuwe versie", "Save new version"))
                SpecificRibbon = SpecificRibbon.Replace("[[[mailtodmsin]]]", toolkit.ML("Plaats e-mail in DMS folder", "Copy e-mail to DMS folder"))
                SpecificRibbon = SpecificRibbon.Replace("[[[addatachments]]]", toolkit.ML("Haal attachment uit DMS folder", "Get attachment from DMS folder"))
                SpecificRibbon = SpecificRibbon.Replace("[[[toggleopenimspanel]]]", toolkit.ML("Toon/Verberg paneel", "Show/Hide panel"))

                Log.WriteToLogExtra("RibbonOpenIMS: Stop GetCustomUI return requested")
                Return SpecificRibbon
            Catch ex As Exception
                ' Any failure during parsing or substitution leaves Office with no custom UI
                ' rather than a half-edited definition.
                Log.WriteToLogExtra("RibbonOpenIMS: Stop GetCustomUI catch return nothing")
                Return Nothing
            End Try
        Else
            Log.WriteToLogExtra("RibbonOpenIMS: Stop GetCustomUI return nothing")
            Return Nothing
        End If

    End Function

    Public Function RibbonConnectionCheck() As Boolean
        ' checks if the linking to server is alright. 

        Log.WriteToLog("Begin RibbonConnectionCheck")
        Dim returnresults As String = ""

        ' This setting applies process-wide and enables these protocol versions for every later
        ' web request made through ServicePointManager, not only for this check.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Ssl3

        addin.protocoltouse = "https://"
        ' It probes over https first, and the protocol that answers stays in addin.protocoltouse
        ' for later posts.
        returnresults = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        ' With Usessl set to "yes" the server is only asked over https: no fallback to http.
        If InStr(returnresults, "ok") = 0 And toolkit.strUsessl <> "yes" Then
            addin.protocoltouse = "http://"
            returnresults = toolkit.postDataSingleTry("command=outlook_get_clientbuttons", "")
        End If

        ' Any response that contains "ok" anywhere counts as success, and InStr returns 0 only
        ' when those letters are absent.
        If InStr(returnresults, "ok") = 0 Then
            ' missing post write false and return false
            Log.WriteToLog("RibbonConnectionCheck returned false")
            connected = False
            Return False
        Else
            ' After a single-try probe succeeds, the same command is sent again through postData.
            ' The final connected value depends on this second answer.
            returnresults = toolkit.postData("command=outlook_get_clientbuttons", "")
        End If

        If InStr(returnresults, "ok") = 0 Then
            Log.WriteToLog("RibbonConnectionCheck returned false")
            connected = False
            Return False
        Else
            Log.WriteToLog("RibbonConnectionCheck returned true")
            connected = True
            Return True
        End If

    End Function


    ''' <summary>
    ''' Shared handler for the five ribbon buttons that move or fetch documents. The tag selects the
    ''' action, and no branch runs if the add-in's own ConnectionCheck fails. Exceptions inside a
    ''' branch are handled there; anything else ends in a message box.
    ''' </summary>
    Private Sub ButtonClick(ByVal tag As String, ByRef Cancel As Boolean, ByVal control As Microsoft.Office.Core.IRibbonControl)
        ' make changes according to the tag of the pressed button. 

        Log.WriteToLogExtra("RibbonOpenIMS: Start ButtonClick")
        Try
            If Not addin.ConnectionCheck() Then Exit Sub

            Log.WriteToLog("Button with tag " & tag & " was clicked in RibbonOpenIMS.ButtonClick")

            ' handle selection calls for ribbon, application objects are not available at start.
            If Not control.Context.ToString.Contains("Outlook.ExplorerClass") Then
                Try
                    addin.handleSelectionCallsForRibbon()
                Catch ex As Exception
                    Log.WriteToLog("No CurrentItem")
                End Try
                Log.WriteToLog("RibbonOpenIMS.ButtonClick Detailview")
            End If

            Log.WriteToLog("RibbonOpenIMS.ButtonClick step6 " & tag)

            If tag = "MailToDMS" Then
                Try
                    Dim dmsTransfer As New toDMS
                    ' MailToDMS and AttachmentToDMS build the same transfer thread and differ only
                    ' in the mode argument: 2 here, 1 for attachments. Errors in either are
                    ' swallowed without a message.
                    toolkit.startThread(dmsTransfer.getThread(addin.Application.ActiveExplorer.Selection, 2, toolkit))

                Catch ex As Exception
                End Try
            ElseIf tag = "LinkToDMS" Then
                Select Case LinkToDms
                    Case ""
                        MsgBox(toolkit.ML("Geen adres om te starten!", "No address to start!"))
                    Case Else
                        Dim address As String = LinkToDms
                        If address.Substring(0, 4).ToLower <> "http" Then
                            If address.Substring(0, 1) = "/" Then
                                address = "http://" & toolkit.strServer & address
                            Else
                                address = "http://" & toolkit.strServer & "/" & address
                            End If
                        End If
                        If toolkit.OpenBrowser(address) = False Then
                            MsgBox(toolkit.ML("Kon de webbrowser niet starten!", "Could not start the webbrowser!"))
                        End If
                End Select
            ElseIf tag = "AttachmentToDMS" Then
                Try
                    Dim dmsTransfer As New toDMS
                    toolkit.startThread(dmsTransfer.getThread(addin.Application.ActiveExplorer.Selection, 1, toolkit))

                Catch ex As Exception
                End Try
            ElseIf tag = "OverwriteExistingDocument" Then
                Try
                    Dim attachmentSel As New AttachmentSelect(toolkit)
                    attachmentSel.setEmails(addin.Application.ActiveExplorer.Selection)
                    attachmentSel.ShowDialog()

                    ' The dialog yields either an attachment or an e-mail, and an attachment takes
                    ' precedence. In IntelligentLocation, a chosen file means a new version of
                    ' that existing document (third argument), and a chosen folder means a new
                    ' document there (second argument). If both are empty, nothing is uploaded.
                    If Not attachmentSel.resultattachment Is Nothing Then
                        Dim intlocation As New IntelligentLocation(toolkit, attachmentSel.resultattachment, addin)
                        intlocation.ShowDialog()
                        If intlocation.retfile <> vbNullString Then
                            Dim dmsTransfer As New toDMS
                            toolkit.startThread(dmsTransfer.getThread(attachmentSel.resultattachment, "", intlocation.retfile, toolkit))
                        ElseIf intlocation.retfolder <> vbNullString Then
                            Dim dmsTransfer As New toDMS
                            toolkit.startThread(dmsTransfer.getThread(attachmentSel.resultattachment, intlocation.retfolder, "", toolkit))
                        End If
                    ElseIf Not attachmentSel.resultemail Is Nothing Then
                        Dim intlocation As New IntelligentLocation(toolkit, attachmentSel.resultemail, addin)
                        intlocation.ShowDialog()
                        If intlocation.retfile <> vbNullString Then
                            Dim dmsTransfer As New toDMS
                            toolkit.startThread(dmsTransfer.getThread(attachmentSel.resultemail, "", intlocation.retfile, toolkit))
                        ElseIf intlocation.retfolder <> vbNullString Then
                            Dim dmsTransfer As New toDMS
                            toolkit.startThread(dmsTransfer.getThread(attachmentSel.resultemail, intlocation.retfolder, "", toolkit))
                        End If

                    End If

                Catch ex As Exception
                    MsgBox(ex.Message & ex.StackTrace)
                End Try
            ElseIf tag = "MailToDMSIn" Then
                ' The form is wired to the add-in before the recent-folders refresh. A failure in
                ' that refresh is shown and then rethrown, so the outer Catch closes the form.
                Dim destfolderform As DestinationFolder = toolkit.getDestFolder()
                destfolderform.addin = Me.addin
                Try
                    Try
                        destfolderform.updateRecentFolders2()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        Throw ex
                    End Try
                    ' Show comes before setSelection, so the form is already open when it receives
                    ' the explorer selection.
                    destfolderform.Show()
                    destfolderform.setSelection(addin.Application.ActiveExplorer.Selection)
                Catch ex As Exception
                    destfolderform.Close()
                End Try
            ElseIf tag = "AddAttachments" Then
                Log.WriteToLog("RibbonOpenIMS.ButtonClick before AddAttachments 1")
                Try
                    Dim aaform As AddAttachments = toolkit.getAddAttach()
                    Try
                        ' Shown modelessly, unlike the overwrite dialogs. Failures in building the
                        ' form and in showing it are logged separately.
                        aaform.Show()
                    Catch ex As Exception
                        Log.WriteToLog("Exception showing AddAttchments")
                    End Try
                Catch ex As Exception
                    Log.WriteToLog("Exception initializing AddAttachments")
                End Try
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Log.WriteToLogExtra("RibbonOpenIMS:  ButtonClick")
    End Sub

    ''' <summary>
    ''' Runs only when the local settings pass CheckSettings and the server answers. Otherwise every
    ''' flag keeps its False default and connected stays False.
    ''' </summary>
    Public Sub MakeButtonsForRibbon()
        ' for the buttons that are on the ribbon, make them visible or invisible according to settings

        Log.WriteToLogExtra("RibbonOpenIMS: Start MakeButtonsForRibbon")
        Log.WriteToLog("RibbonOpenims.MakeButtons was called")
        If toolkit.CheckSettings = True Then
            If RibbonConnectionCheck() Then
                Dim returnresults As String = ""
                Try
                    ' A third post of the same command after RibbonConnectionCheck. If it throws,
                    ' returnresults stays empty and no feature flag is set.
                    returnresults = toolkit.postData("command=outlook_get_clientbuttons", "")
                Catch ex As Exception
                    Log.WriteToLog("Exception during toolkit.postData in ThisAddin.MakeButtons")
                End Try

                ServerSettings = returnresults
                Log.WriteToLog("Serversettings in RibbonOpenims.MakeButtons: " & ServerSettings)

                ' This only ever sets the flag. Clearing it again is left to whatever resets the
                ' add-in.
                If InStr(ServerSettings, "disableOutlookLogging") <> 0 Then addin.disableOutlookLogging = True

                If InStr(ServerSettings, "linktodms:") > 0 Then
                    Dim linktodmstext As String = Mid(ServerSettings, InStr(ServerSettings, "linktodms:") + 10)
                    LinkToDms = Mid(linktodmstext, 1, InStr(linktodmstext, ":") - 1)
                    If LinkToDms.Length < 6 Then
                        Dim addtolinktodms As String = Mid(Mid(linktodmstext, InStr(linktodmstext, ":")), 1, InStr(Mid(Mid(linktodmstext, InStr(linktodmstext, ":")), 2), ":"))
                        LinkToDms = LinkToDms & addtolinktodms
                    End If
                    ShowLinkToDmsAllowed = True
                    ShowLinkToDms = True
                End If

                If InStr(returnresults, "Allow TogglePanel") <> 0 Then
                    ShowToggleOpenIMSPanelAllowed = True
                    ShowToggleOpenIMSPanel = True
                End If
                If InStr(returnresults, "E-mails to DMS clipboard") <> 0 Then
                    ShowMailToDmsAllowed = True
                    ShowMailToDms = True
                End If
                ' Both spellings of the marker enable the folder button.
                If InStr(returnresults, "E-mails to speficied folder") <> 0 Or InStr(returnresults, "E-mails to specified folder") <> 0 Then
                    ShowMailToDmsInAllowed = True
                    ShowMailToDmsIn = True
                End If
                If InStr(returnresults, "Attachments to DMS clipboard") <> 0 Then
                    ShowAttachmentsToDmsAllowed = True
                    ShowAttachmentsToDms = True
                End If
                If InStr(returnresults, "Overwrite existing document") <> 0 Then
                    ShowOverwriteExistingDocumentAllowed = True
                    ShowOverwriteExistingDocument = True
                End If
                If InStr(returnresults, "showaddattachmentsbutton") <> 0 Then
                    ShowAddAttachmentsAllowed = True
                End If
                If InStr(returnresults, "showbuttonsindetailview") <> 0 Then
                    ShowButtonsInDetailView = True

                    Log.WriteToLog("showbuttonsindetailview = True")
                End If
                If InStr(returnresults, "processattachmentsbeforeupload") <> 0 Then
                End If
                If InStr(returnresults, "Process sent items when subject contains:") > 0 Then
                    ' The offset 41 is the length of the marker. For example, "Process sent items
                    ' when subject contains:REF:" stores "REF" and enables loading meta fields for
                    ' sent items.
                    addin.ProcessSentItemsWhenSubjectContains = Mid(returnresults, InStr(returnresults, "Process sent items when subject contains:") + 41)
                    addin.ProcessSentItemsWhenSubjectContains = Mid(addin.ProcessSentItemsWhenSubjectContains, 1, InStr(addin.ProcessSentItemsWhenSubjectContains, ":") - 1)
                    addin.LoadMetaFieldsSentItems = True
                    Log.WriteToLog("RibbonOpenIMS: LoadMetaFieldsSentItems = True")
                End If
            End If
        End If
        Log.WriteToLogExtra("RibbonOpenIMS: Stop MakeButtonsForRibbon")
    End Sub
    Public Sub CheckLoggingRibbon()
        ' called from start and if restarted. Sets or clears the logging files
        ' cleared in startup class, but has to be done here because in restart, disableOutlookLogging will be made true by this class

        Log.WriteToLogExtra("RibbonOpenIMS: Start CheckLoggingRibbon")
        If addin.disableOutlookLogging = True Then
            Log.doLog = False
            ' Logging is switched off on this instance before clearing, so nothing from this point
            ' is written after the clear.
            Log.ClearLogging()
        Else
            Log.WriteToLog("RibbonOpenIMS: disableOutlookLogging = False")
        End If
        Log.WriteToLogExtra("RibbonOpenIMS: Stop CheckLoggingRibbon")
    End Sub

    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        ' store the ribbonui object

        Log.WriteToLogExtra("RibbonOpenIMS: Called Ribbon_Load")
        ribbon = ribbonUI
    End Sub

    Public Sub ApplicationExplorer_FolderSwitch()
        ' Only logs. Folder and selection changes do not alter any ribbon flags here.
        Log.WriteToLogExtra("RibbonOpenIMS: Called ApplicationExplorer_FolderSwitch")
    End Sub

    Public Sub ApplicationExplorer_SelectionChange()
        Log.WriteToLogExtra("RibbonOpenIMS: Called ApplicationExplorer_SelectionChange")
    End Sub

    ''' <summary>
    ''' Scans the manifest resource names case-insensitively and returns the first match read fully
    ''' as text. It returns Nothing when no name matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        ' read in the xml file for the ribbon

        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function
#Region "Ribbon Callbacks"

    ''' <summary>
    ''' Office calls these callbacks by the names given in the ribbon XML. The Enabled callbacks
    ''' always return True, so a button's presence is controlled only through its Visible flag.
    ''' </summary>
    Public Sub btnMailToDMSClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("MailToDMS", True, control)
    End Sub
    Public Function btnMailToDMSEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnMailToDMSVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowMailToDms
    End Function

    Public Sub btnLinkToDMSClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("LinkToDMS", True, control)
    End Sub
    Public Function btnLinkToDMSEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnLinkToDMSVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowLinkToDms
    End Function

    Public Sub btnAttachmentsToDMSClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("AttachmentToDMS", True, control)
    End Sub
    Public Function btnAttachmentsToDMSEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnAttachmentsToDMSVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowAttachmentsToDms
    End Function

    Public Sub btnOverwriteExistingDocumentClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("OverwriteExistingDocument", True, control)
    End Sub
    Public Function btnOverwriteExistingDocumentEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnOverwriteExistingDocumentVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowOverwriteExistingDocument
    End Function

    Public Sub btnMailToDMSInClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("MailToDMSIn", True, control)
    End Sub
    Public Function btnMailToDMSInEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnMailToDMSInVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowMailToDmsIn
    End Function

    Public Sub btnAddAttachmentsClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        ButtonClick("AddAttachments", True, control)
    End Sub
    Public Function btnAddAttachmentsEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
    Public Function btnAddAttachmentsVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowAddAttachments
    End Function

    ''' <summary>
    ''' Unlike the other buttons, this goes straight to the add-in without the ButtonClick
    ''' connection check or logging.
    ''' </summary>
    Public Sub btnToggleOpenIMSPanelClick(ByVal control As Microsoft.Office.Core.IRibbonControl)
        addin.TogglePanel()
    End Sub
    Public Function btnToggleOpenIMSPanelVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return ShowToggleOpenIMSPanel
    End Function
    Public Function btnToggleOpenIMSPanelEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Only "detail" and "edit" change anything, and any other value leaves all flags as they are.
    ''' LinkToDms and the panel toggle are never touched here. New flag values take effect only when
    ''' Office queries the Visible callbacks again.
    ''' </summary>
    Public Sub ToggleButtons(ByVal toggle As String)
        ' make buttons visible or invisible based on context (detailview readview (textobject toggle) or ribbonview ("edit"))

        Log.WriteToLogExtra("RibbonOpenIMS: Start ToggleButtons")
        ' In detail view, AddAttachments is always hidden. The other four buttons mirror what the
        ' server allowed, but only if ShowButtonsInDetailView is on.
        If toggle = "detail" Then
            ShowAddAttachments = False
            If ShowButtonsInDetailView Then
                ShowAttachmentsToDms = ShowAttachmentsToDmsAllowed
                ShowMailToDms = ShowMailToDmsAllowed
                ShowMailToDmsIn = ShowMailToDmsInAllowed
                ShowOverwriteExistingDocument = ShowOverwriteExistingDocumentAllowed
            Else
                ShowAttachmentsToDms = False
                ShowMailToDms = False
                ShowMailToDmsIn = False
                ShowOverwriteExistingDocument = False
            End If
        End If

        ' In edit view, the four mail and attachment buttons are always hidden. AddAttachments is
        ' shown only when the server allowed it and ShowButtonsInDetailView is on.
        If toggle = "edit" Then
            If ShowButtonsInDetailView Then
                ShowAddAttachments = ShowAddAttachmentsAllowed
            End If
            ShowAttachmentsToDms = False
            ShowMailToDms = False
            ShowMailToDmsIn = False
            ShowOverwriteExistingDocument = False
        End If
        Log.WriteToLogExtra("RibbonOpenIMS: Stop ToggleButtons")
    End Sub
End Class
