' Stand-in for the document-library server's web part base (not the real server). A part renders
' through RenderWebPart; ReplaceTokens fills _WPQ_ (the part's qualifier) and _LogonUser_ (the login);
' ClassResourcePath is the web's URL + /wpresources/<part assembly>; SaveProperties keeps the part's
' Personal properties per page, part and user while the process runs, and the next request gets them.
Imports System.Reflection
Imports System.Web.UI
Imports Microsoft.SharePoint.WebControls

Namespace Microsoft.SharePoint.WebPartPages
    Public Enum Storage
        None
        Personal
        [Shared]
    End Enum

    Public Enum Permissions
        None = 0
        ModifyPersonalProperties = 1
    End Enum

    <AttributeUsage(AttributeTargets.Property)> _
    Public Class WebPartStorageAttribute
        Inherits Attribute
        Public ReadOnly Storage As Storage

        Public Sub New(ByVal storage As Storage)
            Me.Storage = storage
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)> _
    Public Class FriendlyNameAttribute
        Inherits Attribute
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public MustInherit Class WebPart
        Inherits Control
        Implements INamingContainer

        Private Shared ReadOnly personalStore As New Dictionary(Of String, Dictionary(Of String, Object))
        Private _saveProperties As Boolean

        Protected Overridable Sub RenderWebPart(ByVal output As HtmlTextWriter)
            RenderChildren(output)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            RenderWebPart(writer)
        End Sub

        Public Function ReplaceTokens(ByVal input As String) As String
            Return input.Replace("_WPQ_", ClientID).Replace("_LogonUser_", LibraryStore.CurrentLogin())
        End Function

        Public ReadOnly Property ClassResourcePath() As String
            Get
                Return SPControl.GetContextWeb(Context).Url & "/wpresources/" & [GetType]().Assembly.GetName().Name
            End Get
        End Property

        Public ReadOnly Property Permissions() As Permissions
            Get
                Return Permissions.ModifyPersonalProperties
            End Get
        End Property

        Public Property SaveProperties() As Boolean
            Get
                Return _saveProperties
            End Get
            Set(ByVal value As Boolean)
                _saveProperties = value
                If Not value Then Return
                Dim values As New Dictionary(Of String, Object)
                For Each prop In PersonalProperties()
                    values(prop.Name) = prop.GetValue(Me, Nothing)
                Next
                SyncLock personalStore
                    personalStore(PersonalKey()) = values
                End SyncLock
            End Set
        End Property

        ' The user's saved Personal properties are in place before the part's Init handlers run.
        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            Dim values As Dictionary(Of String, Object) = Nothing
            SyncLock personalStore
                personalStore.TryGetValue(PersonalKey(), values)
            End SyncLock
            If values IsNot Nothing Then
                For Each prop In PersonalProperties()
                    If values.ContainsKey(prop.Name) Then prop.SetValue(Me, values(prop.Name), Nothing)
                Next
            End If
            MyBase.OnInit(e)
            ' Mono's FastCGI server loses part of an unbuffered response, so this host keeps the
            ' response buffered; what the part writes during its events still comes first.
            Context.Response.Buffer = True
        End Sub

        Private Function PersonalKey() As String
            Return Context.Request.Path & "|" & UniqueID & "|" & LibraryStore.CurrentLogin()
        End Function

        Private Function PersonalProperties() As IEnumerable(Of PropertyInfo)
            Return [GetType]().GetProperties().Where(Function(p) p.CanWrite AndAlso _
                p.GetCustomAttributes(GetType(WebPartStorageAttribute), True).Cast(Of WebPartStorageAttribute)().Any(Function(a) a.Storage = Storage.Personal))
        End Function
    End Class
End Namespace
