' Shows document-server case folders in an Outlook task pane as two trees: a favorites tree and a
' tree of cases that match the sender of the current mail. Data arrives by form POSTs to the
' server's gate.php using the toolkit's session key. A reply is either a comma list of name/id
' pairs, each loaded through loadCases and DoLoadCases, or an XML folder tree that becomes
' TreeNodes whose Name holds the folder id. Dragging over a tree highlights the node under the
' pointer, and Timer1 expands it after a delay; dropping opens a form that registers the item in
' that folder. The fields thenode, thetreeview and CurrentCase carry state between the drag
' events, the timer and node selection.
Imports System.Data
Imports System.Text
Imports System.Xml
Imports System.Net
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports System.Drawing
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualStudio.Tools
Imports System.Threading

Public Class UserControlOpenIMSAdvanced
  
  ''' <summary>
  ''' Captions for the two panel buttons. The constructor fills them from tagged values in the
  ''' server settings, or from localized defaults.
  ''' </summary>
  Private buttonTopText As String = ""
  Private buttonBottomText As String = ""
  Private toolkit As OpenIMSToolkit
  Private addin As ThisAddIn
  Private dest As DestinationFolder
  Private td As toDMS
  Private pane As Microsoft.Office.Tools.CustomTaskPane
  Private CurrentCase As String
  ''' <summary>
  ''' Collects the id of every node that addFoldersToTree builds. The code here only adds to it.
  ''' </summary>
  Private dmsFolders As New ArrayList
  ''' <summary>
  ''' Node last hovered during a drag, and its tree. TreeDragOver sets both, Timer1_Tick expands the
  ''' node, and TreeViewAlg_DragLeave uncolors it.
  ''' </summary>
  Private thenode As TreeNode
  Private thetreeview As TreeView
  Private Log As New AddinLog
  ''' <summary>
  ''' Set to True once DoLoadData has parsed at least one name/id pair from a comma-list reply.
  ''' </summary>
  Public hasData As Boolean = False

  ''' <summary>
  ''' InitializeComponent must run before any label, button or timer is touched, because those
  ''' controls only exist after it.
  ''' </summary>
  Public Sub New(ByRef tk As OpenIMSToolkit, ByRef theaddin As ThisAddIn, ByVal activepanel As String)
    If theaddin.disableOutlookLogging = True Then
      Log.doLog = False
    End If

    ' This call is required by the designer.
    InitializeComponent()

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start new")

    toolkit = tk

    addin = theaddin

    LabelNoCaseAlg.Text = toolkit.ML("Geen dossiers gevonden", "No cases found")
    LabelNoCaseAlg.Visible = False
    LabelNoCaseSpec.Text = toolkit.ML("Geen dossiers gevonden", "No cases found")
    LabelNoCaseSpec.Visible = False

    ' A tagged setting has the form "buttontoptag:Mine:". The tag is 13 characters long, so Mid
    ' starts just after it and the text is cut at the next colon, giving "Mine". The value must
    ' end with a colon, or the length passed to Mid becomes negative.
    If InStr(addin.ServerSettings, "buttontoptag:") > 0 Then
      buttonTopText = Mid(addin.ServerSettings, InStr(addin.ServerSettings, "buttontoptag:") + 13)
      buttonTopText = Mid(buttonTopText, 1, InStr(buttonTopText, ":") - 1)
    End If
    If buttonTopText = "" Then buttonTopText = toolkit.ML("Favorieten", "Favorites")

    ' The same parse as above, with a 16-character tag.
    If InStr(addin.ServerSettings, "buttonbottomtag:") > 0 Then
      buttonBottomText = Mid(addin.ServerSettings, InStr(addin.ServerSettings, "buttonbottomtag:") + 16)
      buttonBottomText = Mid(buttonBottomText, 1, InStr(buttonBottomText, ":") - 1)
    End If
    If buttonBottomText = "" Then buttonBottomText = toolkit.ML("Actief", "Active")

    SingleRegistration.Text = toolkit.ML("Registreer in DMS", "Save to DMS")

    ' The same parse again, with a 22-character tag. An empty value keeps the localized default
    ' caption.
    If InStr(addin.ServerSettings, "singleregistrationtag:") > 0 Then
      Dim tempvalue = Mid(addin.ServerSettings, InStr(addin.ServerSettings, "singleregistrationtag:") + 22)
      tempvalue = Mid(tempvalue, 1, InStr(tempvalue, ":") - 1)
      If tempvalue <> "" Then
        SingleRegistration.Text = tempvalue
      End If
    End If

    ' Delay before a node hovered during a drag is expanded by Timer1_Tick. Timer intervals are in
    ' milliseconds.
    Timer1.Interval = addin.delayTimeTreeExpandeNode

    initializePanels(activepanel)
    ' When the first control in the info panel is hidden, the panel collapses to zero height so it
    ' takes no space.
    If PanelInfo.Controls(0).Visible = False Then
      PanelInfo.Height = 0
    End If

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop new")
  End Sub

  ''' <summary>
  ''' "advanced" and "advancedinv" keep the button bar and show only the favorites or only the
  ''' contact panel, with the matching caption. "general" and "contact" show one panel and hide the
  ''' buttons and bar. Any other value leaves every panel visible.
  ''' </summary>
  Private Sub initializePanels(ByVal activepanel As String)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start initializePanels")

    If activepanel = "advanced" Then
      PanelCenterSpec.Visible = False
      LabelActivePanel.Text = buttonTopText
    ElseIf activepanel = "advancedinv" Then
      PanelCenterAlg.Visible = False
      LabelActivePanel.Text = buttonBottomText
    ElseIf activepanel = "general" Then
      PanelCenterSpec.Visible = False
      ButtonTop.Visible = False
      ButtonBottom.Visible = False
      PanelButtons.Visible = False
    ElseIf activepanel = "contact" Then
      PanelCenterAlg.Visible = False
      ButtonTop.Visible = False
      ButtonBottom.Visible = False
      PanelButtons.Visible = False
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop initializePanels")
  End Sub

  ''' <summary>
  ''' Fills TreeViewSpec with the cases that match a mail's subject, sender name and sender address,
  ''' one level deep.
  ''' </summary>
  Public Sub loadContact(ByVal subject As String, ByVal sender As String, ByVal senderaddress As String)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start loadContact")
    ' The contacts folder and its items are COM objects, so each is released once the lookup is
    ' done.
    Dim adresBook As MAPIFolder = GetDefaultAddressBook()
    Dim items As Items = adresBook.Items
    ' An apostrophe in the address is doubled, as the filter syntax asks inside a quoted value.
    Dim filter As String = "[Email1Address]='" & Replace(senderaddress, "'", "''") & "'"

    Dim Addr As _ContactItem = items.Find(filter)
    If Not Addr Is Nothing Then
      System.Runtime.InteropServices.Marshal.ReleaseComObject(Addr)
    End If
    System.Runtime.InteropServices.Marshal.ReleaseComObject(items)
    System.Runtime.InteropServices.Marshal.ReleaseComObject(adresBook)

    ' The "complete" command returns XML, which DoLoadData builds in one pass. The slow variant
    ' returns a comma list that costs one request per case.
    Dim command_to_use = "outlook_get_cases_by_email_complete"
    If (addin.useSlowContactPanel = True) Then
      command_to_use = "outlook_get_cases_by_email"
    End If

    DoLoadData(command_to_use, TreeViewSpec, subject, sender, senderaddress, True)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop loadContact")
  End Sub

  ''' <summary>
  ''' Returns the default Contacts folder, or Nothing when the MAPI namespace cannot be obtained.
  ''' The Finally block releases the namespace after GetDefaultFolder has returned. The caller owns
  ''' the returned folder and must release it, as loadContact does.
  ''' </summary>
  Private Function GetDefaultAddressBook() As Outlook.MAPIFolder
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start GetDefaultAddressBook")
    Dim nspace As Outlook._NameSpace = addin.Application.GetNamespace("MAPI")
    If Not (nspace Is Nothing) Then
      Try
        Log.WriteToLogExtra("Stop GetDefaultAddressBook return requested")
        Return nspace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
      Finally
        System.Runtime.InteropServices.Marshal.ReleaseComObject(nspace)
      End Try
    Else
      Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop GetDefaultAddressBook return nothing")
      Return Nothing
    End If
  End Function

  Private Sub ButtonTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTop.Click
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start ButtonTop_Click")
    PanelCenterSpec.Visible = False
    PanelCenterAlg.Visible = True
    LabelActivePanel.Text = buttonTopText

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop ButtonTop_Click")
  End Sub

  Private Sub ButtonBottom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBottom.Click
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start ButtonBottom_Click")

    ' The contact data is requested first; the panel switch happens only after that call returns.
    addin.getActiveItemAndLoadContact()

    PanelCenterAlg.Visible = False
    PanelCenterSpec.Visible = True
    LabelActivePanel.Text = buttonBottomText

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop ButtonBottom_Click")
  End Sub

  ''' <summary>
  ''' Fills TreeViewAlg with the user's favorites. The empty search strings add no search fields to
  ''' the request.
  ''' </summary>
  Public Sub LoadData()
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start LoadData")
    Dim command_to_use = "outlook_get_user_favorites"
    DoLoadData(command_to_use, TreeViewAlg, "", "", "", False)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop LoadData")
  End Sub

  ''' <summary>
  ''' Posts command to the server and rebuilds view from the reply. When the toolkit has no
  ''' settings, it does nothing. A WebException leaves the result empty, so the view is cleared and
  ''' the "No cases found" label for that tree is shown.
  ''' </summary>
  Private Sub DoLoadData(ByVal command As String, ByRef view As TreeView, ByVal subject As String, ByVal email As String, ByVal emailaddress As String, ByVal singlelevel As Boolean)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start DoLoadData")
    If toolkit.GetSettings = True Then

      Dim key As String = toolkit.strKey
      Dim server As String = toolkit.strServer

      Dim client As New Net.WebClient
      Dim strResult As String = ""

      Dim subjectSearch As String = ""
      Dim emailSearch As String = ""
      Dim emailAddressSearch As String = ""

      ' Each search field is added only when it is non-empty, and it is escaped as a form value.
      If subject <> "" Then subjectSearch = "&subject=" & Uri.EscapeDataString(subject)
      If email <> "" Then emailSearch = "&email=" & Uri.EscapeDataString(email)
      If emailaddress <> "" Then emailAddressSearch = "&emailaddress=" & Uri.EscapeDataString(emailaddress)
      Dim destinationUrl As String = ""
      Try
        client.Headers.Add("content-type", "application/x-www-form-urlencoded")
        destinationUrl = addin.protocoltouse & server & "/nkit/gate.php"
        strResult = client.UploadString(destinationUrl, "client=OpenIMSOutlookTransferClient" & "&command=" & command & "&sessionkey=" & key & subjectSearch & emailSearch & emailAddressSearch)
      Catch ex As WebException
      End Try

      Me.Refresh()
      ' The tree stays disabled until buildCaseTree or DoLoadCases enables it again.
      view.Enabled = False
      view.Nodes.Clear()

      If strResult <> "" Then
        If view.Name = "TreeViewAlg" Then
          LabelNoCaseAlg.Visible = False
        End If
        If view.Name = "TreeViewSpec" Then
          LabelNoCaseSpec.Visible = False
        End If

        ' XML reply: each child of the root element is handed to buildCaseTree.
        If command = "outlook_get_cases_by_email_complete" Then
          Dim xmlDoc As New XmlDocument
          xmlDoc.LoadXml(strResult)
          Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
          For Each xmlElement As XmlElement In xmlRoot
            buildCaseTree(view, xmlElement, True)
          Next
        Else

          ' A comma-list reply holds name,id pairs. For example, "Alpha,c1,Beta,c2" gives two
          ' passes: loadCases("c1", favName "Alpha"), then loadCases("c2", favName "Beta").
          ' CurrentCase ends as the last id.
          Dim caseResult() As String = strResult.Split(",")

          For i As Int16 = 0 To caseResult.Length - 1 Step 2
            Dim thecase = caseResult(i + 1)
            Dim casename = caseResult(i)
            CurrentCase = thecase
            hasData = True
            loadCases(thecase, view, singlelevel, Nothing, casename)
          Next
        End If
      Else
        If view.Name = "TreeViewAlg" Then
          LabelNoCaseAlg.Visible = True
        End If
        If view.Name = "TreeViewSpec" Then
          LabelNoCaseSpec.Visible = True
        End If
      End If
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop DoLoadData")
  End Sub

  ''' <summary>
  ''' Adds one root node per child of each "folders" element. After each XML child, it enables the
  ''' view, selects the first root and runs CheckNodes to select the node matching CurrentCase.
  ''' </summary>
  Public Sub buildCaseTree(ByRef view As TreeView, ByVal rootXML As XmlElement, Optional ByVal uitgevouwen As Boolean = False)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start buildCaseTree")
    For Each element As XmlElement In rootXML
      If element.Name = "folders" Then
        For Each subelement As XmlElement In element
          addFoldersToTree(view.Nodes.Add(""), subelement)
        Next
      End If

      view.Enabled = True
      Me.Refresh()

      If view.Nodes.Count > 0 Then
        view.SelectedNode = view.Nodes(0)
        If view.Nodes(0).Nodes.Count > 0 Then
          CheckNodes(view, view.Nodes(0).Nodes)
        End If
      End If
    Next

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop buildCaseTree")
  End Sub

  ''' <summary>
  ''' An id that starts with "(" is cut after the first ")" unless subtrees are allowed. For
  ''' example, "(12)abc" becomes "(12)". Because thecase is ByRef, the caller's variable changes
  ''' too.
  ''' </summary>
  Public Sub loadCases(ByRef thecase As String, ByRef view As TreeView, ByVal singlelevel As Boolean, ByVal thisnode As TreeNode, Optional ByVal favName As String = "nothing")
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start loadCases")

    If (thecase.StartsWith("(")) Then
      Dim i As Integer = thecase.IndexOf(")")

      If (Not addin.outlookallowsubtrees) Then
        thecase = thecase.Substring(0, i + 1)
      End If
    End If
    DoLoadCases(thecase, view, singlelevel, thisnode, False, favName)
  End Sub

  ''' <summary>
  ''' Fetches a case's folder tree and merges it into view. With no node given, new roots are added.
  ''' With a node given, that node's topmost ancestor is emptied and refilled, and the node with the
  ''' same id is expanded and scrolled into view. Network failures end in a thrown Exception, which
  ''' callers must catch.
  ''' </summary>
  Public Sub DoLoadCases(ByRef thecase As String, ByRef view As TreeView, ByVal singlelevel As Boolean, ByVal thisnode As TreeNode, Optional ByVal fromdoubleclick As Boolean = False, Optional favName As String = "nothing")
    If toolkit.GetSettings = True Then
      ' This local thenode shadows the field of the same name, so climbing to the root here does
      ' not change the drag state.
      Dim thenode As TreeNode = thisnode
      Dim key As String = toolkit.strKey
      Dim server As String = toolkit.strServer

      Dim client As New Net.WebClient
      Dim strResult As String
      Dim rootFolder As String = ""
      Dim command_to_use As String

      Dim topnode As TreeNode = thisnode

      ' With subtrees allowed, the server is also told the root case: the Name of the top
      ' ancestor, or thecase itself when no node is given. Otherwise rootfolder is sent empty.
      If (addin.outlookallowsubtrees = True) Then
        If (Not topnode Is Nothing) Then
          While topnode.Parent IsNot Nothing
            topnode = topnode.Parent
          End While
          rootFolder = topnode.Name
        Else
          rootFolder = thecase
        End If
      End If
      ' singlelevel asks for one level only. Otherwise a partial tree is requested when the add-in
      ' uses partial trees, and the full tree when it does not.
      If (singlelevel = True) Then
        command_to_use = "outlook_get_casetree_singlelevel"
      Else
        command_to_use = "outlook_get_casetree"
        If (addin.usePartialCasetree = True) Then
          command_to_use = "outlook_get_partialcasetree"
        End If
      End If

      Dim destinationUrl As String = ""

      ' Up to three attempts, pausing 1 and then 2 seconds between them. The pauses block the
      ' calling thread, which for these event handlers is the UI thread. After the third failure a
      ' generic Exception with a localized message is thrown. thecase, rootFolder and favName are
      ' escaped as form values.
      Try
        client.Headers.Add("content-type", "application/x-www-form-urlencoded")
        destinationUrl = addin.protocoltouse & server & "/nkit/gate.php"
        strResult = client.UploadString(destinationUrl, "client=" & "OpenIMSOutlookTransferClient" _
          & "&command=" & command_to_use & "&case=" & Uri.EscapeDataString(thecase) & "&sessionkey=" & key _
            & "&rootfolder=" & Uri.EscapeDataString(rootFolder) & "&casename=" & Uri.EscapeDataString(favName))
      Catch ex As WebException
        System.Threading.Thread.Sleep(1000)
        Try
          client.Headers.Add("content-type", "application/x-www-form-urlencoded")
          destinationUrl = addin.protocoltouse & server & "/nkit/gate.php"
          strResult = client.UploadString(destinationUrl, "client=" & "OpenIMSOutlookTransferClient" _
            & "&command=" & command_to_use & "&case=" & Uri.EscapeDataString(thecase) & "&sessionkey=" & key _
              & "&rootfolder=" & Uri.EscapeDataString(rootFolder) & "&casename=" & Uri.EscapeDataString(favName))
        Catch ex2 As WebException
          System.Threading.Thread.Sleep(2000)
          Try
            client.Headers.Add("content-type", "application/x-www-form-urlencoded")
            destinationUrl = addin.protocoltouse & server & "/nkit/gate.php"
            strResult = client.UploadString(destinationUrl, "client=" & "OpenIMSOutlookTransferClient" _
                                                                    & "&command=" & command_to_use & "&case=" & Uri.EscapeDataString(thecase) & "&sessionkey=" & key _
                                                                      & "&rootfolder=" & Uri.EscapeDataString(rootFolder) & "&casename=" & Uri.EscapeDataString(favName))
          Catch ex3 As WebException
            Throw New System.Exception(toolkit.ML("Fout tijdens het versturen van de data", "Error while sending data"))
          End Try
        End Try
      End Try

      If strResult <> "" Then
        Try
          Dim xmlDoc As New XmlDocument
          xmlDoc.LoadXml(strResult)
          Dim xmlRoot As XmlElement = xmlDoc.DocumentElement

          ' Only a reply whose root element is "folders" changes the tree. Any other well-formed
          ' root leaves the tree unchanged.
          If xmlRoot.Name = "folders" Then
            For Each subelement As XmlElement In xmlRoot
              If thenode Is Nothing Then
                addFoldersToTree(view.Nodes.Add(""), subelement)
              Else
                While thenode.Parent IsNot Nothing
                  thenode = thenode.Parent
                End While
                thenode.Nodes.Clear()
                addFoldersToExistingRootNode(thenode, subelement)
                ' Find searches all levels by Name, which holds the folder id. This relocates the
                ' requested node among the freshly built children.
                Dim tempnodes() As TreeNode = thenode.Nodes.Find(thisnode.Name, True)
                If tempnodes.Count > 0 Then
                  tempnodes(0).Expand()
                  tempnodes(0).EnsureVisible()
                End If
              End If
            Next

          End If
          view.Enabled = True
        Catch ex As System.Exception
          Me.Refresh()
          Me.Hide()
        End Try
        view.Enabled = True
        Me.Refresh()

        If view.Nodes.Count > 0 Then
          view.SelectedNode = view.Nodes(0)

          ' After a double-click, CurrentCase becomes this case, and each root's children are
          ' searched for it unless the first root is that case.
          If (fromdoubleclick = True) Then
            CurrentCase = thecase

            For Each rootnode As TreeNode In view.Nodes
              If (view.SelectedNode.Name <> thecase) Then
                CheckNodes(view, rootnode.Nodes)
              End If
            Next
          End If
        End If
      End If
    End If

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop loadCases")
  End Sub

  ''' <summary>
  ''' Builds one node from a folder element and recurses into its children. Text comes from the
  ''' "name" attribute unless rName is given; the string "nothing" means no rName. Name always gets
  ''' the "id" attribute, which every lookup in this control relies on.
  ''' </summary>
  Public Sub addFoldersToTree(ByVal rootNode As TreeNode, ByVal rootXML As XmlElement, Optional ByVal uitgevouwen As Boolean = False, Optional ByVal rName As String = "nothing")
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start addFoldersToTree")
    If rName = "nothing" Then
      rootNode.Text = rootXML.GetAttribute("name")
    Else
      rootNode.Text = rName
    End If
    rootNode.Name = rootXML.GetAttribute("id")
    If CurrentCase <> Nothing Then
      If CurrentCase.Equals(rootNode.Name) Then
      End If
    End If
    dmsFolders.Add(rootNode.Name)
    For Each element As XmlElement In rootXML
      ' A child is added with the id as its text. The recursive call then replaces that text with
      ' the child's name.
      addFoldersToTree(rootNode.Nodes.Add(element.GetAttribute("id")), element)
    Next
    If uitgevouwen = True Then
      rootNode.Expand()
      rootNode.EnsureVisible()
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop addFoldersToTree")
  End Sub

  ''' <summary>
  ''' Like addFoldersToTree, but keeps rootNode's own text and name and only appends the element's
  ''' children under it.
  ''' </summary>
  Public Sub addFoldersToExistingRootNode(ByVal rootNode As TreeNode, ByVal rootXML As XmlElement, Optional ByVal uitgevouwen As Boolean = False)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start addFoldersToExistingRootNode")
    For Each element As XmlElement In rootXML
      addFoldersToTree(rootNode.Nodes.Add(element.GetAttribute("id")), element)
    Next
    If uitgevouwen = True Then
      rootNode.Expand()
      rootNode.EnsureVisible()
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop addFoldersToExistingRootNode")
  End Sub

  ''' <summary>
  ''' Depth-first search for the node whose Name equals CurrentCase, selecting it. Exit Sub leaves
  ''' only the current level, so the caller's loop goes on scanning siblings and a later match can
  ''' replace the selection. When CurrentCase is empty, nothing is selected.
  ''' </summary>
  Private Sub CheckNodes(ByRef view As TreeView, ByVal col As TreeNodeCollection)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start CheckNodes")
    Try
      For Each node As TreeNode In col
        If CurrentCase <> "" Then
          If CurrentCase.Equals(node.Name) Then
            view.SelectedNode = node
            Exit Sub
          End If
        End If

        If node.Nodes.Count > 0 Then
          CheckNodes(view, node.Nodes)
        End If
      Next
    Catch ex As System.Exception
      Log.WriteToLog("Exception in Checknodes: " & ex.Message)
    End Try
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop CheckNodes")
  End Sub

  Private Sub TreeDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeDragDrop")
    e.Effect = DragDropEffects.Copy

    Dim dragdropItemName As New StringBuilder("")
    Dim msgType As Integer = 1

    ' A drag with "Text" data is taken as a mail: msgType stays 1 and no name is read, so the form
    ' receives "email".
    With e.Data
      Dim mailSubject As String = DirectCast(.GetData("Text"), String)

      If mailSubject = Nothing Then
        'Actually the attachment is a "file group descriptor" (FileGroupDescriptor)
        Dim msgContent As IO.Stream
        msgContent = CType(.GetData("FileGroupDescriptor"), IO.Stream)
        ' Anything else (a file from the desktop) carries neither, and is not taken.
        If msgContent Is Nothing Then Exit Sub
        ' The first byte of the descriptor is the item count. Only a count of 1 is handled; any
        ' other count leads to the message below.
        msgType = msgContent.ReadByte()

        If msgType = 1 Then
          'attachment!
          Dim fileData(511) As Byte

          msgContent.Read(fileData, 0, 512)
          Dim i As Integer = 75 'skip the empty bytes in the beginning
          'get filename from buffer until we find a null char
          While (fileData(i) <> 0)
            dragdropItemName.Append(Convert.ToChar(fileData(i)))
            i = i + 1
          End While
          msgContent.Close()
        End If
      End If


      'sender is the treeview being dragged over 
      'we want to know the TreeNode the mouse is hovering over
      If msgType = 1 Then

        Dim tree As TreeView = TryCast(sender, TreeView)
        ' Same offset as in TreeDragOver (button bar height, while the bar shows, plus 8 pixels).
        ' Both must agree so the node dropped on is the one that was highlighted.
        Dim pos As Point = Me.PointToScreen(Me.Location)
        If PanelButtons.Visible Then pos.Y = pos.Y + PanelButtons.Height
        If Not tree.Equals(Nothing) Then
          Dim x As Integer = e.X - pos.X
          Dim y As Integer = e.Y - pos.Y - 8
          ' GetNodeAt takes coordinates relative to the tree, so the control's screen origin and
          ' the offset are subtracted from the screen position of the drop.
          Dim node As TreeNode = tree.GetNodeAt(New Point(x, y))
          If node IsNot Nothing Then

            Try
              Dim item As String = ""

              If dragdropItemName.ToString() <> "" Then
                item = "document"
              Else
                item = "email"
              End If

              ' The form registers the dragged item in the folder whose id is the dropped node's
              ' Name. Any failure while creating or showing it is ignored.
              Dim form As toDMSForm = New toDMSForm(toolkit, addin, item, pos)
              form.saveTo = node.Name
              form.Show()
              form.dragdropItemName = dragdropItemName.ToString()
            Catch ex As System.Exception
            End Try
            'change color back to white
            node.BackColor = Color.White
            node.ForeColor = Color.Black
          End If

        End If
      Else
        ' Shown when the descriptor holds more or fewer than one file. The message asks the user
        ' to drag one attachment at a time.
        MsgBox("Sleep 1 bijlage tegelijk.", MsgBoxStyle.Information, "Bijlagen")
      End If

    End With
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeDragDrop")
  End Sub

  Private Sub TreeDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeDragEnter")
    e.Effect = DragDropEffects.Copy
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeDragEnter")
  End Sub

  ''' <summary>
  ''' sender is the tree under the pointer, and Tree is the tree whose nodes are recolored. Each
  ''' DragOver event re-highlights only the node under the pointer and arms Timer1 so that node
  ''' expands after the configured delay.
  ''' </summary>
  Private Sub TreeDragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs, ByRef Tree As TreeView)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeDragOver")
    e.Effect = DragDropEffects.Copy
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 1")
    'sender is the treeview being dragged over 
    'we want to know the TreeNode the mouse is hovering over

    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 2")
    Dim senderTree As TreeView = TryCast(sender, TreeView)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 3")
    Dim pos As Point = Me.PointToScreen(Me.Location)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 4")
    If PanelButtons.Visible Then pos.Y = pos.Y + PanelButtons.Height
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 5")

    If Not senderTree.Equals(Nothing) Then
      Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 6")
      Dim x As Integer = e.X - pos.X
      Dim y As Integer = e.Y - pos.Y - 8
      Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 7")
      Dim node As TreeNode = senderTree.GetNodeAt(New Point(x, y))
      Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 8")
      If node IsNot Nothing Then
        Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 9")
        'First uncolor ALL the nodes
        For Each mynode As TreeNode In Tree.Nodes
          TreeViewOpenIMS_CheckAndHighlightNode(mynode, node)
        Next mynode


        Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 10")
        ' When the pointer reaches a different node, the timer is stopped and restarted. Start on
        ' a timer that is already running does not reset it, so the delay counts from when the
        ' pointer arrived on the current node, not from the last mouse move.
        If (node IsNot Nothing And Not node Is thenode) Then
          Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 11")
          If (Timer1.Enabled = True) Then
            Timer1.Stop()
          End If
          Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 12")
          thenode = node
          Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 13")
          thetreeview = senderTree
        End If
        Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 14")
        Timer1.Start()
        Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 15")
      End If
      Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Step 16")
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeDragOver")
  End Sub


  ''' <summary>
  ''' Post-order walk that colors currentnode blue on white text and resets every other node to
  ''' black on white.
  ''' </summary>
  Private Sub TreeViewOpenIMS_CheckAndHighlightNode(ByRef node As TreeNode, ByRef currentnode As TreeNode)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeViewOpenIMS_CheckAndHighlightNode")
    For Each mynode As TreeNode In node.Nodes
      TreeViewOpenIMS_CheckAndHighlightNode(mynode, currentnode)
    Next mynode
    If node.Equals(currentnode) Then
      node.BackColor = Color.CornflowerBlue
      node.ForeColor = Color.White
    Else
      node.BackColor = Color.White
      node.ForeColor = Color.Black
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeViewOpenIMS_CheckAndHighlightNode")
  End Sub

  ''' <summary>
  ''' A node with the placeholder text loads more folders under it when partial trees are on; any
  ''' error is shown in a message box. Any other node opens its folder in the default browser,
  ''' unless the add-in turns that off.
  ''' </summary>
  Private Sub TreeViewOpenIMS_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeViewOpenIMS_NodeMouseDoubleClick")
    If e.Node.Text = "Dubbelklik voor meer folders" Or e.Node.Text = "Doubleclick for more folders" Then
      If addin.usePartialCasetree = True Then
        Try
          DoLoadCases(e.Node.Name, e.Node.TreeView, False, e.Node, True)
        Catch ex As System.Exception
          MsgBox(ex.Message)
        End Try
      End If
    Else
      If Not addin.noSiteOnDoubleclick Then
        If toolkit.GetSettings = True Then
          Dim key As String = toolkit.strKey
          Dim server As String = toolkit.strServer
          Dim clientWebsite As New Net.WebClient
          Dim folderId As String = e.Node.Name
          Dim protocol = "http://"
          If toolkit.strUsessl = "yes" Then
            protocol = "https://"
          End If
          ' Default link built from the server name. The server's reply replaces it when
          ' non-empty; "nolink" clears it.
          Dim url As String = protocol & server & "/openims/openims.php?mode=dms&currentfolder=" & folderId
          Const command_to_use As String = "outlook_get_case_url"
          Dim destinationUrl As String = addin.protocoltouse & server & "/nkit/gate.php"
          Dim result = ""
          clientWebsite.Headers.Add("content-type", "application/x-www-form-urlencoded")
          Try
            result = clientWebsite.UploadString(destinationUrl, "client=" & "OpenIMSOutlookTransferClient" _
                                                                     & "&command=" & command_to_use & "&casefolder=" & folderId & "&sessionkey=" & key)
          Catch ex As Net.WebException
            ' One retry after one second. If the retry also fails, the url is cleared, so nothing
            ' is opened.
            Try
              Thread.Sleep(1000)
              result = clientWebsite.UploadString(destinationUrl, "client=" & "OpenIMSOutlookTransferClient" _
                                                                            & "&command=" & command_to_use & "&casefolder=" & folderId & "&sessionkey=" & key)
            Catch ex2 As Net.WebException
              url = ""
            End Try
          End Try
          If Not String.IsNullOrEmpty(result) Then
            If result = "nolink" Then
              url = ""
            Else
              url = result
            End If
          End If

          If Not String.IsNullOrEmpty(url) Then
            Dim target As Uri = Nothing
            ' Only an absolute http or https address is passed to Process.Start. Anything else is
            ' dropped silently.
            If Uri.TryCreate(url, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
              System.Diagnostics.Process.Start(target.AbsoluteUri)
            End If
          End If
        End If
      End If
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeViewOpenIMS_NodeMouseDoubleClick")
  End Sub

  Private Sub TreeViewAlg_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewAlg.DragDrop
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewAlg_DragDrop")
    TreeDragDrop(sender, e)
  End Sub

  Private Sub TreeViewAlg_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewAlg.DragEnter
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewAlg_DragEnter")
    TreeDragEnter(sender, e)
  End Sub

  Private Sub TreeViewAlg_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewAlg.DragOver
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewAlg_DragOver")
    TreeDragOver(sender, e, TreeViewAlg)
  End Sub

  Private Sub TreeViewAlg_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeViewAlg.DragLeave
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewAlg_DragLeave")
    'change color back to white
    If thenode IsNot Nothing Then
      thenode.BackColor = Color.White
      thenode.ForeColor = Color.Black
    End If

  End Sub

  Private Sub TreeViewAlg_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeViewAlg.NodeMouseDoubleClick
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewAlg_NodeMouseDoubleClick")
    TreeViewOpenIMS_NodeMouseDoubleClick(sender, e)
  End Sub

  Private Sub TreeViewSpec_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewSpec.DragDrop
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_DragDrop")
    TreeDragDrop(sender, e)
  End Sub

  Private Sub TreeViewSpec_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewSpec.DragEnter
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_DragEnter")
    TreeDragEnter(sender, e)
  End Sub

  Private Sub TreeViewSpec_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeViewSpec.DragOver
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_DragOver")
    TreeDragOver(sender, e, TreeViewSpec)
  End Sub

  Private Sub TreeViewSpec_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeViewSpec.DragLeave
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_DragLeave")
  End Sub

  Private Sub TreeViewSpec_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeViewSpec.NodeMouseDoubleClick
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_NodeMouseDoubleClick")
    TreeViewOpenIMS_NodeMouseDoubleClick(sender, e)
  End Sub

  ''' <summary>
  ''' Opens the destination-folder dialog for the mails selected in the active explorer. If
  ''' refreshing its recent folders fails, the message is shown and rethrown to the outer Catch,
  ''' which closes the dialog. The dialog is shown before the selection is passed to it.
  ''' </summary>
  Private Sub SingleRegistration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SingleRegistration.Click
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start SingleRegistration_Click")

    Dim destf As DestinationFolder = toolkit.getDestFolder
    destf.addin = addin
    Try
      Try
        destf.updateRecentFolders2()
      Catch ex As System.Exception
        MsgBox(ex.Message)
        Throw ex
      End Try
      destf.Show()

      destf.setSelection(addin.Application.ActiveExplorer().Selection)
    Catch ex As System.Exception
      destf.Close()
    End Try
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop SingleRegistration_Click")
  End Sub

  Private Sub TreeViewAlg_NodeMouseHover(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseHoverEventArgs) Handles TreeViewAlg.NodeMouseHover

  End Sub

  Private Sub TreeViewSpec_NodeMouseHover(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseHoverEventArgs) Handles TreeViewSpec.NodeMouseHover
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Called TreeViewSpec_NodeMouseHover")
    TreeView_DoNodeMouseHover(sender, e, TreeViewSpec)
  End Sub

  ''' <summary>
  ''' Only TreeViewSpec is wired to this. Hovering a collapsed node fetches its folders when the
  ''' name from character 35 on is "root" or partial trees are on, then expands it.
  ''' </summary>
  Private Sub TreeView_DoNodeMouseHover(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseHoverEventArgs, ByRef view As TreeView)
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Start TreeView_DoNodeMouseHover")
    Dim activeNode As TreeNode = e.Node
    If Not activeNode.IsExpanded Then
      If Not activeNode.Equals(Nothing) Then
        Dim thecase As String = activeNode.Name

        If Mid(thecase, 35) = "root" Or addin.usePartialCasetree = True Then
          ' An unreachable server is told to the user; the handler itself does not fail.
          Try
            DoLoadCases(thecase, view, False, activeNode)
          Catch ex As System.Exception
            MsgBox(ex.Message)
          End Try
        End If

        activeNode.Expand()
      End If
    End If
    Log.WriteToLogExtra("UserControlOpenIMSAdvanced: Stop TreeView_DoNodeMouseHover")
  End Sub

  ''' <summary>
  ''' Timer1 acts as a one-shot: it stops on its first tick, and TreeDragOver arms it again. The
  ''' hovered node is loaded under the same condition as in TreeView_DoNodeMouseHover, then
  ''' expanded. Server errors are shown in a message box, and the node is still expanded.
  ''' </summary>
  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    Log.WriteToLogExtra("Timer function begin")
    Timer1.Stop()
    If (Not thenode.IsExpanded) Then
      Dim thecase As String = thenode.Name
      If Mid(thecase, 35) = "root" Or addin.usePartialCasetree = True Then
        Try
          DoLoadCases(thecase, thetreeview, False, thenode, True)
        Catch ex As System.Exception
          MsgBox(ex.Message)
        End Try
      End If
    End If
    Log.WriteToLogExtra("Timer expand node")
    thenode.Expand()
    Log.WriteToLogExtra("Timer function end")
  End Sub
End Class
