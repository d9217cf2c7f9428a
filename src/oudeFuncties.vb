' Mirrors a DMS XML tree into an Outlook folder store. copyFromDMS2 walks each XML node
' recursively: "folder" nodes become MAPI folders keyed by DMS id, and "file" nodes become
' document items tagged with guid and version. The first call, made without a root, finds or
' creates the store and collects its folders, and each recursive call passes down the target
' folder, its document items and that folder collection. The module field ol must hold an Outlook
' application before copyFromDMS2 or createTask runs, and loadEml sets it.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

Module oudeFuncties

    Private trd As Threading.Thread
    Private errorB As Boolean
    Private email As Outlook.MailItem
    Private form As OpenIMSOutlookTransferClient
    Private guid, user As String
    Private ol As Outlook.Application
    Private urlXMLFile As String
    Private olApp As System.Windows.Forms.Application
    Private Session As Object
    Private showMail As Boolean
    Private toolkit As OpenIMSToolkit


    ''' <summary>
    ''' toeTeVoegenItem is the current XML node and root the Outlook folder it goes into.
    ''' currentDocItems holds the parent folder's document items keyed by guid, and folders holds
    ''' existing folders keyed by DMS id; a top-level call passes only the node.
    ''' </summary>
    Public Sub copyFromDMS2(ByVal toeTeVoegenItem As XmlNode, Optional ByVal root As Outlook.MAPIFolder = Nothing, Optional ByVal currentDocItems As Collection = Nothing, Optional ByVal folders As Collection = Nothing)

        '########################################
        'Functie voor synchroniseren vanuit DMS.
        'Ja, alles kan korter maar dit is uitleg
        'voor een ieder
        '########################################

        Dim item As XmlNode
        Dim folder As Outlook.MAPIFolder = Nothing
        Dim url As String = ""
        Dim omsTitle As String = ""
        Dim documentItems As Collection = Nothing
        Dim documentItem As Outlook.DocumentItem = Nothing
        Dim guid As String = ""
        Dim version As String = ""
        Dim vergelijk As String()
        Dim update As Boolean = True

        Dim omsNS As Outlook.NameSpace
        omsNS = ol.GetNamespace("MAPI")

        showMail = False

        Dim dmsFolders As Collection = folders

        If root Is Nothing Then

            Try
                ' When no folder has this name the lookup throws, and the catch adds the store
                ' file from application data, takes the last store as the new one and names it so
                ' later runs find it.
                root = omsNS.Folders("OpenIMS Offline DMS")
            Catch ex As Exception
                omsNS.AddStore(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/OpenIMS/OpenIMSOfflineDMS.pst")
                Dim last As Outlook.MAPIFolder = omsNS.Folders.GetLast()
                last.Name = "OpenIMS Offline DMS"
                last.Description = "OpenIMS Offline DMS" + vbNewLine + "Part of the OpenIMS Outlook Integration Project" + vbNewLine + "More Information can be found at http://www.openims.example" + vbNewLine + "©2007 ValleLix ICT, The Netherlands"
                root = last
            End Try

            ' Only the top-level call builds this collection, non-recursively from root; deeper
            ' calls reuse it through the folders argument.
            dmsFolders = getDocFolders(root, False)
            'dit kan netter in !!!
            For Each temp As Outlook.MAPIFolder In dmsFolders
                output("In Collection: " & temp.Name & " => " & temp.Description)
            Next

        End If

        If toeTeVoegenItem.Name = "folder" Then

            output("Folder wordt toegevoegd")

            Try
                ' The lookup key is the DMS id, which a newly created folder stores in its
                ' Description. On a hit the name is overwritten from the XML.
                folder = dmsFolders(toeTeVoegenItem.Attributes.GetNamedItem("id").InnerText)
                folder.Name = toeTeVoegenItem.Attributes.GetNamedItem("name").InnerText

                output("Folder is al aanwezig: " & folder.Name)

                documentItems = getDocItems(folder)

            Catch ex As Exception
                ' Any failure in the lookup, including a missing id, falls through to creating a
                ' new folder under root.
                output("Folder niet gevonden: " & toeTeVoegenItem.Attributes.GetNamedItem("name").InnerText)

                folder = root.Folders.Add(toeTeVoegenItem.Attributes.GetNamedItem("name").InnerText)
                folder.Description = toeTeVoegenItem.Attributes.GetNamedItem("id").InnerText
            End Try

            output("Folder " & folder.Name & " is aangemaakt")


        ElseIf toeTeVoegenItem.Name = "file" Then

            ' Children with other names are ignored, and a missing child leaves its value as an
            ' empty string.
            For Each child As XmlNode In toeTeVoegenItem.ChildNodes

                If child.Name = "url" Then
                    'url
                    url = child.InnerText
                ElseIf child.Name = "title" Then
                    output("File title = " & child.InnerText)
                    omsTitle = child.InnerText

                ElseIf child.Name = "guid" Then
                    output("GUID = " & child.InnerText)
                    guid = child.InnerText
                ElseIf child.Name = "version" Then
                    output("version = " & child.InnerText)
                    version = child.InnerText
                End If
            Next

            Try
                ' A Nothing collection or an unknown guid throws here, so update becomes True and
                ' a new item is added.
                documentItem = currentDocItems(guid)

                ' The Comment holds the guid on its first line and the version on its second, as
                ' written when the item is saved.
                vergelijk = Split(documentItem.FormDescription.Comment, vbNewLine)

                ' Versions compare as numbers (10 is newer than 9). Equal or older clears
                ' documentItem (already present). Newer keeps it, so the attachment gets replaced below.
                If vergelijk(0) = guid Then
                    If vergelijk(1) = version Then
                        update = False
                        documentItem = Nothing

                    ElseIf Val(vergelijk(1)) > Val(version) Then
                        update = False
                        documentItem = Nothing
                    ElseIf Val(vergelijk(1)) < Val(version) Then
                        update = False
                    End If
                End If
            Catch ex As Exception
                update = True

            End Try

            If update = True Then
                output("Nieuwe file wordt toegevoed: " & omsTitle)

                Dim insertDoc As Outlook.DocumentItem
                ' New items go into root, which in a recursive call is the enclosing folder.
                insertDoc = root.Items.Add("IPM.Document")

                insertDoc.Attachments.Add(url)
                insertDoc.Subject = omsTitle

                insertDoc.FormDescription.Comment = guid & vbNewLine & version
                insertDoc.Save()
            Else
                If Not documentItem Is Nothing Then
                    output("Nieuwe versie beschikbaar van " & omsTitle)


                    ' Attachments are 1-based, and the first one is taken to be the document.
                    documentItem.Attachments.Item(1).Delete()
                    documentItem.Attachments.Add(url)
                    documentItem.Save()

                Else
                    output("File is al aanwezig: " & omsTitle)

                End If
            End If


        End If

        ' Nodes other than "folder" leave folder as Nothing, so their children are added to the
        ' same parent.
        If folder Is Nothing Then
            folder = root
        End If

        For Each child As XmlNode In toeTeVoegenItem

            ' documentItems is Nothing unless an existing folder was found, so every file under a
            ' new folder is added as new.
            copyFromDMS2(child, folder, documentItems, dmsFolders)

        Next


    End Sub


    ''' <summary>
    ''' Replaces ol with a new Outlook application and saves an empty mail in Deleted Items. The
    ''' wrapper then imports the file at url with format flag 1024, saves it and displays it; every
    ''' exception is swallowed silently.
    ''' </summary>
    Public Sub loadEml(ByVal url As String)
        Try
            MsgBox(url)

            ol = New Outlook.Application

            Dim mi As Outlook.MailItem
            mi = ol.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems).Items.Add(Outlook.OlItemType.olMailItem)

            MsgBox("Outlook.Application() gedaan")

            Dim sv As Redemption.SafeMailItem = ol.CreateObject("Redemption.SafeMailItem")

            MsgBox("CreateObject gedaan")

            ' The mail is saved before the wrapper is bound to it.
            mi.Save()

            sv.Item = mi

            sv.Import(url, 1024)

            MsgBox("import gedaan")

            sv.Save()

            sv.display()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Relies on ol already being set, for example by loadEml, and saves an empty task.
    ''' </summary>
    Public Sub createTask()

        Dim ts As Outlook.TaskItem
        ts = ol.CreateItem(Outlook.OlItemType.olTaskItem)

        ts.Save()

    End Sub

    ''' <summary>
    ''' Returns a new Object whatever the arguments are.
    ''' </summary>
    Function getDocFolders(ByVal folder As Outlook.MAPIFolder, ByVal recursive As Boolean) As Object
        Return New Object
    End Function

    Function output(ByVal text As String) As Object
        Return New Object
    End Function

    Function getDocItems(ByVal folder As Outlook.MAPIFolder) As Object
        Return New Object
    End Function

End Module
