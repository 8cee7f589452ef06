' Shows a dialog that lists the mail folders of an Exchange mailbox, reached through EWS, as a
' tree so the user can pick one or several folders. On load, Connect builds the credentials and
' the service, then FillTree walks the mailbox root and AddFolder recurses into child folders,
' placing each one through AddNode. SelectedFoldersXML is read while the tree fills, to pre-check
' or pre-select folders, and it is rebuilt on OK. Cancelled is set by the Cancel button and is
' read between folders, which works because AddNode pumps messages with DoEvents.
Imports System.Runtime.InteropServices
Imports Independentsoft.Exchange
Imports System.Net


Public Class frmEmail2DBExchange
    Public EWSUrl As String = ""
    Public UserName As String = ""
    Public Password As String = ""
    ''' <summary>
    ''' On input this holds either a raw folder Id or a series of
    ''' &lt;Folder&gt;&lt;Id&gt;..&lt;/Id&gt;&lt;Name&gt;..&lt;/Name&gt;&lt;/Folder&gt; fragments.
    ''' On OK it is replaced with the fragments for the folders chosen in the tree.
    ''' </summary>
    Public SelectedFoldersXML As String = ""
    Public SingleSelect As Boolean = False
    Public OtherMailbox As String = ""


    Private Service As Service
    Private Connected As Boolean
    Private WhileFilling As Boolean
    Private Cancelled As Boolean
    Private LastError As String = ""

    Private Shared folderTable As Hashtable = New Hashtable()

    Private Function Connect() As Boolean
        Try

            Dim creds As NetworkCredential
            Dim Domain As String = ""
            If UserName.Contains("\") Then
                Dim Parts As String() = Split(UserName, "\", 2)
                Domain = Parts(0)
                UserName = Parts(1)
                creds = New NetworkCredential(UserName, Password, Domain)
            Else
                creds = New NetworkCredential(UserName, Password)
            End If
            Service = New Service(EWSUrl, creds)
            Service.CookieContainer = New System.Net.CookieContainer
            Connect = True
            TreeFolders.Enabled = False
            btnOK.Enabled = False
            ' The form is shown and pumped before filling, so it is visible while the tree grows.
            Show()
            Application.DoEvents()
            WhileFilling = True
            FillTree()
            WhileFilling = False
        Catch
            ' This also catches exceptions from FillTree that are neither ServiceRequestException
            ' nor WebException.
            MsgBox("Error Connecting To " & EWSUrl & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.OkCancel, "Email2DB")
            Connect = False
            btnOK.Enabled = False
            TreeFolders.Enabled = False
        End Try
    End Function

    Private Sub FillTree()
        TreeFolders.ImageList = ImageList1
        ' In single-select mode there are no checkboxes, and the choice is the tree's
        ' SelectedNode.
        TreeFolders.CheckBoxes = Not SingleSelect
        Try
            Dim response As FindFolderResponse

            ' Lists the top-level folders under the root of the delegated mailbox when one is
            ' named, otherwise under the signed-in user's root.
            If OtherMailbox.Length > 0 Then
                Dim m As New Mailbox(OtherMailbox)
                Dim root As New StandardFolderId(StandardFolder.MailboxRoot, m)
                response = Service.FindFolder(root)
            Else
                response = Service.FindFolder(StandardFolder.MailboxRoot)
            End If

            Dim MailFolder As Independentsoft.Exchange.Folder
            For Each MailFolder In response.Folders
                AddFolder(MailFolder)
                If Cancelled Then Exit For
            Next
            If TreeFolders.Nodes.Count > 0 Then
                TreeFolders.Nodes(0).Expand()
            End If
            TreeFolders.Enabled = True
            btnOK.Enabled = True
        Catch e As Independentsoft.Exchange.ServiceRequestException
            MsgBox(e.Message, MsgBoxStyle.OkOnly)
            TreeFolders.Enabled = False
            btnOK.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch e As System.Net.WebException
            MsgBox(e.Message, MsgBoxStyle.OkOnly)
            TreeFolders.Enabled = False
            btnOK.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End Try
    End Sub
    Private Sub AddFolder(ByVal MailFolder As Independentsoft.Exchange.Folder)
        Try
            Dim OK As Boolean = False
            ' Folders whose class contains "ipf.note", or that have no class, are kept. Any other
            ' folder is skipped together with its whole subtree.
            If Not MailFolder.FolderClass Is Nothing Then
                If InStr(MailFolder.FolderClass.ToString.ToLower, "ipf.note") > 0 Then
                    OK = True
                End If
            Else
                OK = True
            End If
            If Not OK Then Exit Sub
            AddNode(MailFolder.FolderId.Id, MailFolder.ParentId.Id, MailFolder.DisplayName)
            If MailFolder.ChildFolderCount > 0 Then
                Dim folders As FindFolderResponse
                Dim NewFolder As Independentsoft.Exchange.Folder
                ' Makes one FindFolder request per folder that has children, recursing
                ' depth-first.
                folders = Service.FindFolder(MailFolder.FolderId)
                For Each NewFolder In folders.Folders
                    If Cancelled Then Exit For
                    AddFolder(NewFolder)
                Next
            End If
        Catch
            ' On error the folder, and any children not yet added, are left out, and only the
            ' message is kept.
            LastError = Err.Description
        End Try
    End Sub
    Private Sub AddNode(ByVal ID As String, ByVal ParentID As String, ByVal FolderName As String)
        Try
            Dim InboxNode As TreeNode = Nothing
            If FolderName = "Working Set" Then
                LastError = "sd"
            End If
            ' The search is by node key, which is the folder Id, across all levels. A parent not
            ' found yet is the mailbox root itself, so a root node is created with its Id as key
            ' and the mailbox name as its text.
            Dim ParentNodes As TreeNode() = TreeFolders.Nodes.Find(ParentID, True)
            Dim ParentNode As TreeNode
            If ParentNodes.GetUpperBound(0) = -1 Then
                ParentNode = TreeFolders.Nodes.Add(ParentID, IIf(OtherMailbox.Length = 0, UserName, OtherMailbox))
                ParentNode.ImageIndex = 2
            Else
                ParentNode = ParentNodes(0)
                ParentNode.ImageIndex = 1
            End If
            Dim NewNode As TreeNode = ParentNode.Nodes.Add(ID, FolderName)
            ' The match is on the exact "<Id>..</Id>" fragment, or on the whole string equal to
            ' the Id for the single-Id form.
            If InStr(SelectedFoldersXML, "<Id>" & ID & "</Id>") > 0 Or SelectedFoldersXML = ID Then
                If Not SingleSelect Then
                    NewNode.Checked = True
                Else
                    TreeFolders.SelectedNode = NewNode
                End If
                If TreeFolders.SelectedNode Is Nothing Then TreeFolders.SelectedNode = NewNode
            End If
            ' InboxNode is local, so this fallback looks only at the node just added: the first
            ' node whose text starts with "inbox" becomes selected when nothing else is.
            If Mid(NewNode.Text.ToLower, 1, 5) = "inbox" Then InboxNode = NewNode
            If TreeFolders.SelectedNode Is Nothing And Not InboxNode Is Nothing Then
                TreeFolders.SelectedNode = InboxNode
            End If
            TreeFolders.Refresh()
            Me.Refresh()
            ' Lets clicks, including Cancel, be processed while the tree is being filled.
            Application.DoEvents()
        Catch
            LastError = Err.Description
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            SelectedFoldersXML = ""
            If Not SingleSelect Then
                ' Top-level nodes are checked first, then GetChildNodes adds checked descendants
                ' depth-first, so the XML keeps the tree order.
                For Each Node As TreeNode In TreeFolders.Nodes
                    If Node.Checked Then
                        AddSelected(Node)
                    End If
                    Call GetChildNodes(Node)
                Next
            Else
                If Not TreeFolders.SelectedNode Is Nothing Then AddSelected(TreeFolders.SelectedNode)
            End If
            DialogResult = Windows.Forms.DialogResult.OK
        Catch
        End Try
    End Sub
    Private Sub GetChildNodes(ByVal currNode As TreeNode)
        Dim subNode As TreeNode
        For Each subNode In currNode.Nodes
            If subNode.Checked Then
                AddSelected(subNode)
            End If
            GetChildNodes(subNode)
        Next
    End Sub
    ''' <summary>
    ''' Builds the name from the path without the root segment, then drops a trailing " (n)" suffix.
    ''' For example "user\Inbox (3)" gives "Inbox (3)", and InStrRev finds " (" at 6, so Mid keeps
    ''' "Inbox ", which trims to "Inbox".
    ''' </summary>
    Private Sub AddSelected(ByVal Node As TreeNode)
        Dim t, p As Integer
        Dim name As String = Node.FullPath
        p = InStr(name, "\")
        If p > 0 Then name = Mid(name, p + 1).Trim
        If Mid(name, name.Length, 1) = ")" Then
            t = InStrRev(name, " (")
            If t > 0 Then
                name = Mid(name, 1, t).Trim
            End If
        End If
        ' The name is XML-escaped, but the Id is added as it is.
        SelectedFoldersXML &= "<Folder><Id>" & Node.Name & "</Id><Name>" & System.Security.SecurityElement.Escape(name) & "</Name></Folder>"
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Cancelled = True
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub frmEmail2DBExchange_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Connects only when both the URL and the user name are set; otherwise the tree stays
        ' empty.
        If EWSUrl.Length > 0 And UserName.Length > 0 Then
            Call Connect()
        End If
    End Sub
    ''' <summary>
    ''' Copies the node's checked state to every descendant, recursively.
    ''' </summary>
    Private Sub CheckChildNode(ByVal currNode As TreeNode)
        Dim status As Boolean
        status = currNode.Checked
        Dim subNode As TreeNode
        For Each subNode In currNode.Nodes
            subNode.Checked = status
            CheckChildNode(subNode)
        Next
    End Sub
    Private Sub CheckParentNode(ByVal currNode As TreeNode)
        Dim parNode As TreeNode
        parNode = currNode.Parent
        If parNode Is Nothing Then
            Exit Sub
        End If
        parNode.Checked = True
        For Each itr As TreeNode In parNode.Nodes
            If Not itr.Checked Then
                parNode.Checked = False
                Exit For
            End If
        Next


        CheckParentNode(parNode)
    End Sub
    Private Sub treeview_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeFolders.AfterCheck
        ' Setting Checked on the children raises AfterCheck again, so the handler is detached
        ' while they are updated. This makes one user click cascade once instead of re-entering
        ' for each child.
        RemoveHandler TreeFolders.AfterCheck, AddressOf treeview_AfterCheck
        Call CheckChildNode(e.Node)
        AddHandler TreeFolders.AfterCheck, AddressOf treeview_AfterCheck
    End Sub
End Class
