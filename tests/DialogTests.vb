Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Email2DBExchange
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The stand-in Exchange server, started in-process on a free loopback port with the
''' sample mailboxes file.</summary>
Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly Server As ExchangeServer.EwsServer

    Public Sub New()
        ' Binding to port 0 makes the system pick a free loopback port; stopping the probe then
        ' frees that port for the server's HttpListener.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        ' The mailboxes file is read from the test output directory, so it must be copied there
        ' next to the test assembly.
        Server = New ExchangeServer.EwsServer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mailboxes.xml"), Url)
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the server thread's GetContext throw, which ends its loop.
        Server.Stop()
    End Sub
End Class

Public Class DialogTests
    Implements IClassFixture(Of ServerFixture), IDisposable

    ''' <summary>
    ''' Each test gets its own instance from xUnit, so the dialog, the timer and the counter start
    ''' fresh, while the server fixture is shared by the class.
    ''' </summary>
    Private ReadOnly Url As String
    Private ReadOnly Dialog As New frmEmail2DBExchange()
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread through the message loop, so it still fires
    ''' while a modal message box is pumping messages.
    ''' </summary>
    Private ReadOnly Closer As New Timer With {.Interval = 200}
    Private MessagesClosed As Integer

    Public Sub New(ByVal server As ServerFixture)
        Url = server.Url
        ' Every test connects to the shared server unless it clears EWSUrl before Open.
        Dialog.EWSUrl = Url
        ' An error shows a modal message box; this closes and counts them, so that Show returns.
        AddHandler Closer.Tick, Sub()
                                    ' ToList takes a snapshot first, because closing a form
                                    ' changes Application.OpenForms during the loop.
                                    For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Dialog).ToList()
                                        other.Close()
                                        MessagesClosed += 1
                                    Next
                                End Sub
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Dispose()
        Dialog.Dispose()
    End Sub

    ''' <summary>Sets the dialog's fields as a caller does and shows it; its Load fills the tree.</summary>
    Private Function Open(ByVal userName As String, ByVal password As String, Optional ByVal selected As String = "",
                          Optional ByVal singleSelect As Boolean = False, Optional ByVal otherMailbox As String = "") As TreeView
        ' All fields are set before Show, because they are read while the dialog loads.
        Dialog.UserName = userName
        Dialog.Password = password
        Dialog.SelectedFoldersXML = selected
        Dialog.SingleSelect = singleSelect
        Dialog.OtherMailbox = otherMailbox
        ' The timer must run before Show, because an error message box during loading would block
        ' Show until closed.
        Closer.Start()
        Dialog.Show()
        ' Single throws unless the dialog holds exactly one TreeView among its direct controls.
        Return Dialog.Controls.OfType(Of TreeView)().Single()
    End Function

    Private Function OKEnabled() As Boolean
        Return CType(Dialog.AcceptButton, Button).Enabled
    End Function

    ''' <summary>
    ''' The walk is depth-first with each parent before its children; FullPath joins the node labels
    ''' with the tree's separator, for example "bob\Inbox\Customers".
    ''' </summary>
    Private Shared Function Paths(ByVal nodes As TreeNodeCollection) As List(Of String)
        Dim all As New List(Of String)
        For Each node As TreeNode In nodes
            all.Add(node.FullPath)
            all.AddRange(Paths(node.Nodes))
        Next
        Return all
    End Function

    <Fact>
    Public Sub BrowsesOwnMailFoldersNested()
        Dim tree = Open("CONTOSO\bob", "Secret1")
        ' Calendar and Contacts are left out, and so is the mail folder below Calendar.
        Assert.Equal({"bob", "bob\Inbox", "bob\Inbox\Customers", "bob\Inbox\Customers\Invoices (2026)", "bob\Inbox\Suppliers & Partners",
                      "bob\Sent Items", "bob\Archive"}, Paths(tree.Nodes))
        ' A node's Name is the folder Id, so this checks that the Inbox is selected by default.
        Assert.Equal("bob-inbox", tree.SelectedNode.Name)
        ' Both the tree and the OK button must be enabled.
        Assert.True(tree.Enabled And OKEnabled())
    End Sub

    <Fact>
    Public Sub PicksSeveralFoldersWithTheirSubfolders()
        Dim tree = Open("bob", "Secret1", "<Folder><Id>bob-sent</Id><Name>Sent Items</Name></Folder>")
        Assert.True(tree.Nodes.Find("bob-sent", True).Single().Checked)
        ' Checking Customers also puts its subfolder Invoices in the result, as the expected XML
        ' shows.
        tree.Nodes.Find("bob-customers", True).Single().Checked = True
        Dialog.AcceptButton.PerformClick()
        Assert.Equal(DialogResult.OK, Dialog.DialogResult)
        ' The name is the path below the root label, less a trailing " (n)".
        Assert.Equal("<Folder><Id>bob-customers</Id><Name>Inbox\Customers</Name></Folder>" &
                     "<Folder><Id>bob-invoices</Id><Name>Inbox\Customers\Invoices</Name></Folder>" &
                     "<Folder><Id>bob-sent</Id><Name>Sent Items</Name></Folder>", Dialog.SelectedFoldersXML)
    End Sub

    <Fact>
    Public Sub PicksOneFolder()
        ' In single-select mode the preset value here is a bare folder Id, and the tree shows no
        ' check boxes.
        Dim tree = Open("bob", "Secret1", "bob-suppliers", singleSelect:=True)
        Assert.False(tree.CheckBoxes)
        Assert.Equal("bob-suppliers", tree.SelectedNode.Name)
        Dialog.AcceptButton.PerformClick()
        ' The name is escaped as XML text.
        Assert.Equal("<Folder><Id>bob-suppliers</Id><Name>Inbox\Suppliers &amp; Partners</Name></Folder>", Dialog.SelectedFoldersXML)
    End Sub

    <Fact>
    Public Sub BrowsesAnotherMailbox()
        ' The root node is labelled with the other mailbox's address instead of the user name.
        Dim tree = Open("bob", "Secret1", otherMailbox:="sales@contoso.com")
        Assert.Equal({"sales@contoso.com", "sales@contoso.com\Orders", "sales@contoso.com\Orders\Returns", "sales@contoso.com\Leads"},
                     Paths(tree.Nodes))
        ' Selecting a folder would expand the root anyway; here there is no Inbox to select.
        Assert.True(tree.Nodes(0).IsExpanded)
    End Sub

    <Fact>
    Public Sub CancelKeepsTheSelection()
        Const selected = "<Folder><Id>bob-sent</Id><Name>Sent Items</Name></Folder>"
        Dim tree = Open("bob", "Secret1", selected)
        ' This change must be discarded by Cancel.
        tree.Nodes.Find("bob-archive", True).Single().Checked = True
        Dialog.CancelButton.PerformClick()
        Assert.Equal(DialogResult.Cancel, Dialog.DialogResult)
        Assert.Equal(selected, Dialog.SelectedFoldersXML)
    End Sub

    ''' <summary>
    ''' A wrong password makes the server answer 401, and an unknown address makes it return
    ''' ErrorNonExistentMailbox; either way exactly one message box appears.
    ''' </summary>
    <Theory>
    <InlineData("wrong", "")>
    <InlineData("Secret1", "nobody@contoso.com")>
    Public Sub ServerErrorsShowAMessageAndCancel(ByVal password As String, ByVal otherMailbox As String)
        Dim tree = Open("bob", password, otherMailbox:=otherMailbox)
        Assert.Equal(1, MessagesClosed)
        ' Neither the tree nor the OK button may stay enabled.
        Assert.False(tree.Enabled Or OKEnabled())
        Assert.Equal(DialogResult.Cancel, Dialog.DialogResult)
    End Sub

    <Theory>
    <InlineData(False, "bob")>
    <InlineData(True, "")>
    Public Sub DoesNotConnectWithoutUrlOrUserName(ByVal withUrl As Boolean, ByVal userName As String)
        ' An empty URL or an empty user name must keep the dialog from connecting at all, so no
        ' message box appears and the tree stays empty.
        If Not withUrl Then Dialog.EWSUrl = ""
        Dim tree = Open(userName, "Secret1")
        Assert.Equal(0, MessagesClosed)
        Assert.Empty(tree.Nodes)
        Assert.False(tree.Enabled Or OKEnabled())
    End Sub
End Class
