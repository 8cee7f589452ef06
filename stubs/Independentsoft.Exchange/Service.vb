' Stand-in for the commercial Independentsoft.Exchange client library, which no registry serves.
' Written from the calls that frmEmail2DBExchange makes and the public EWS message format: only
' FindFolder, sent as a SOAP request over HTTP to the service URL.
Imports System.Net
Imports System.Xml.Linq
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

Public Class Service
    Private ReadOnly Url As String
    Private ReadOnly Credentials As ICredentials

    Public Property CookieContainer As CookieContainer

    Public Sub New(ByVal url As String, ByVal credentials As ICredentials)
        Me.Url = url
        Me.Credentials = credentials
    End Sub

    Public Function FindFolder(ByVal parent As StandardFolder) As FindFolderResponse
        Return FindFolder(New StandardFolderId(parent, Nothing))
    End Function

    Public Function FindFolder(ByVal parent As StandardFolderId) As FindFolderResponse
        Dim id = <t:DistinguishedFolderId Id=<%= parent.Id %>/>
        If parent.Mailbox IsNot Nothing Then
            id.Add(<t:Mailbox><t:EmailAddress><%= parent.Mailbox.EmailAddress %></t:EmailAddress></t:Mailbox>)
        End If
        Return FindFolder(id)
    End Function

    Public Function FindFolder(ByVal parent As FolderId) As FindFolderResponse
        Return FindFolder(<t:FolderId Id=<%= parent.Id %>/>)
    End Function

    Private Function FindFolder(ByVal parentId As XElement) As FindFolderResponse
        Dim envelope = <soap:Envelope>
                           <soap:Body>
                               <m:FindFolder Traversal="Shallow">
                                   <m:FolderShape>
                                       <t:BaseShape>AllProperties</t:BaseShape>
                                   </m:FolderShape>
                                   <m:ParentFolderIds><%= parentId %></m:ParentFolderIds>
                               </m:FindFolder>
                           </soap:Body>
                       </soap:Envelope>
        Dim message = Send(envelope)...<m:FindFolderResponseMessage>.First()
        If message.@ResponseClass = "Error" Then
            Throw New ServiceRequestException(message.<m:MessageText>.Value)
        End If
        Dim response As New FindFolderResponse()
        For Each item In message.<m:RootFolder>.<t:Folders>.Elements()
            response.Folders.Add(New Folder With {
                .FolderId = New FolderId(item.<t:FolderId>.@Id),
                .ParentId = New FolderId(item.<t:ParentFolderId>.@Id),
                .DisplayName = item.<t:DisplayName>.Value,
                .FolderClass = item.<t:FolderClass>.Value,
                .ChildFolderCount = CInt(item.<t:ChildFolderCount>.Value)})
        Next
        Return response
    End Function

    ' Raises the WebException of HttpWebRequest for a refused connection or an HTTP error.
    Private Function Send(ByVal envelope As XElement) As XDocument
        Dim request = CType(WebRequest.Create(Url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        request.Credentials = Credentials
        ' Sends the credentials on the first request: without them, Mono's HttpListener answers the
        ' 401 itself, and the retry can hang on that connection.
        request.PreAuthenticate = True
        request.CookieContainer = CookieContainer
        Using body = request.GetRequestStream()
            envelope.Save(body)
        End Using
        Try
            Using response = request.GetResponse()
                Return XDocument.Load(response.GetResponseStream())
            End Using
        Catch e As WebException When e.Response IsNot Nothing
            ' Closing the error response frees its connection for the requests that follow.
            e.Response.Close()
            Throw
        End Try
    End Function
End Class

Public Class FindFolderResponse
    Public ReadOnly Property Folders As New List(Of Folder)
End Class

Public Class Folder
    Public Property FolderId As FolderId
    Public Property ParentId As FolderId
    Public Property DisplayName As String
    ''' <summary>Nothing when the server sends no class.</summary>
    Public Property FolderClass As String
    Public Property ChildFolderCount As Integer
End Class

Public Class FolderId
    Public ReadOnly Property Id As String

    Public Sub New(ByVal id As String)
        Me.Id = id
    End Sub
End Class

Public Enum StandardFolder
    MailboxRoot
End Enum

Public Class StandardFolderId
    Public ReadOnly Property Mailbox As Mailbox
    ''' <summary>The distinguished folder id that EWS names the folder by.</summary>
    Public ReadOnly Property Id As String

    Public Sub New(ByVal folder As StandardFolder, ByVal mailbox As Mailbox)
        Me.Mailbox = mailbox
        Select Case folder
            Case StandardFolder.MailboxRoot
                Id = "root"
        End Select
    End Sub
End Class

Public Class Mailbox
    Public ReadOnly Property EmailAddress As String

    Public Sub New(ByVal emailAddress As String)
        Me.EmailAddress = emailAddress
    End Sub
End Class

Public Class ServiceRequestException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
