' Plain stand-in for an Exchange server's EWS endpoint, so that the dialog has folders to list.
' It answers FindFolder requests, in the EWS message format, from a mailboxes file, and takes
' Basic authentication against the user names and passwords in that file.
Imports System.Net
Imports System.Threading
Imports System.Xml.Linq
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

Public Class EwsServer
    Private ReadOnly Mailboxes As XElement
    Private ReadOnly Listener As New HttpListener()

    ''' <param name="prefix">The URL prefix to listen on, for example http://127.0.0.1:8080/.</param>
    Public Sub New(ByVal mailboxesFile As String, ByVal prefix As String)
        Mailboxes = XElement.Load(mailboxesFile)
        Listener.Prefixes.Add(prefix)
        Listener.AuthenticationSchemes = AuthenticationSchemes.Basic
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch
                Exit Do ' the listener was stopped
            End Try
            Answer(context)
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim user = Authenticate(context)
        If user Is Nothing Then
            ' The request body is left unread, so the connection can't carry another request.
            context.Response.KeepAlive = False
            context.Response.StatusCode = 401
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""Exchange""")
        Else
            Dim request = XDocument.Load(context.Request.InputStream)
            Dim envelope = <soap:Envelope>
                               <soap:Body>
                                   <m:FindFolderResponse>
                                       <m:ResponseMessages>
                                           <%= FindFolder(user, request...<m:ParentFolderIds>.Elements().First()) %>
                                       </m:ResponseMessages>
                                   </m:FindFolderResponse>
                               </soap:Body>
                           </soap:Envelope>
            context.Response.ContentType = "text/xml; charset=utf-8"
            envelope.Save(context.Response.OutputStream)
        End If
        context.Response.Close()
    End Sub

    ''' <summary>The mailbox of the user whose name and password the request carries, or Nothing.
    ''' A name given as DOMAIN\user is compared by the part after the backslash.</summary>
    Private Function Authenticate(ByVal context As HttpListenerContext) As XElement
        Dim identity = TryCast(context.User?.Identity, HttpListenerBasicIdentity)
        If identity Is Nothing Then Return Nothing
        Dim name = identity.Name.Substring(identity.Name.IndexOf("\"c) + 1)
        Return Mailboxes.<Mailbox>.FirstOrDefault(
            Function(b) String.Equals(b.@UserName, name, StringComparison.OrdinalIgnoreCase) AndAlso b.@Password = identity.Password)
    End Function

    ''' <summary>The children of the folder that parentId names: the mailbox root (Id "root") of
    ''' the user's mailbox or of the one whose address it gives, or a folder by its FolderId.</summary>
    Private Function FindFolder(ByVal user As XElement, ByVal parentId As XElement) As XElement
        Dim parent As XElement = Nothing
        If parentId.Name.LocalName = "FolderId" Then
            parent = Mailboxes...<Folder>.FirstOrDefault(Function(f) f.@Id = parentId.@Id)
        ElseIf parentId.@Id = "root" Then
            Dim address = parentId.<t:Mailbox>.<t:EmailAddress>.Value
            parent = If(address Is Nothing, user, Mailboxes.<Mailbox>.FirstOrDefault(
                Function(b) String.Equals(b.@EmailAddress, address, StringComparison.OrdinalIgnoreCase)))
            If parent Is Nothing Then Return Failure("ErrorNonExistentMailbox", "No mailbox has the address " & address & ".")
        End If
        If parent Is Nothing Then Return Failure("ErrorItemNotFound", "The specified object was not found in the store.")
        Return <m:FindFolderResponseMessage ResponseClass="Success">
                   <m:ResponseCode>NoError</m:ResponseCode>
                   <m:RootFolder TotalItemsInView=<%= parent.<Folder>.Count() %> IncludesLastItemInRange="true">
                       <t:Folders>
                           <%= From f In parent.<Folder> Select
                               <t:Folder>
                                   <t:FolderId Id=<%= f.@Id %>/>
                                   <t:ParentFolderId Id=<%= parent.@Id %>/>
                                   <%= If(f.@FolderClass Is Nothing, Nothing, <t:FolderClass><%= f.@FolderClass %></t:FolderClass>) %>
                                   <t:DisplayName><%= f.@DisplayName %></t:DisplayName>
                                   <t:ChildFolderCount><%= f.<Folder>.Count() %></t:ChildFolderCount>
                               </t:Folder> %>
                       </t:Folders>
                   </m:RootFolder>
               </m:FindFolderResponseMessage>
    End Function

    Private Shared Function Failure(ByVal code As String, ByVal text As String) As XElement
        Return <m:FindFolderResponseMessage ResponseClass="Error">
                   <m:MessageText><%= text %></m:MessageText>
                   <m:ResponseCode><%= code %></m:ResponseCode>
                   <m:DescriptiveLinkKey>0</m:DescriptiveLinkKey>
               </m:FindFolderResponseMessage>
    End Function
End Class
