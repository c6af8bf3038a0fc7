' Stand-in for DotNetNuke, the host that loads this module: only the members the module calls.
' Settings live in memory as long as the site runs, in place of DotNetNuke's database.
Imports System.Web
Imports System.Web.UI
Imports DotNetNuke.Entities.Modules.Actions
Imports DotNetNuke.Security

Namespace Entities.Modules
    Public Class PortalModuleBase
        Inherits UserControl
        Public Property ModuleId As Integer
        Public ReadOnly Property Actions As New ModuleActionCollection

        Public ReadOnly Property Settings As Hashtable
            Get
                Return ModuleController.GetModuleSettings(ModuleId)
            End Get
        End Property

        Public Function GetNextActionID() As Integer
            Return Actions.Count + 1
        End Function

        Public Function EditUrl(key As String) As String
            Return Request.Path & "?ctl=" & key & "&mid=" & ModuleId
        End Function
    End Class

    Public Class ModuleController
        Private Shared ReadOnly Store As New Dictionary(Of Integer, Hashtable)

        ' A copy, so that a request reads the settings as they were when it asked.
        Friend Shared Function GetModuleSettings(moduleId As Integer) As Hashtable
            SyncLock Store
                Return If(Store.ContainsKey(moduleId), New Hashtable(Store(moduleId)), New Hashtable)
            End SyncLock
        End Function

        Public Sub UpdateModuleSetting(moduleId As Integer, name As String, value As String)
            SyncLock Store
                If Not Store.ContainsKey(moduleId) Then Store(moduleId) = New Hashtable
                Store(moduleId)(name) = value
            End SyncLock
        End Sub
    End Class
End Namespace

Namespace Entities.Modules.Actions
    Public Class ModuleAction
        Public Title, Url As String
        Public Secure As SecurityAccessLevel
        Public Visible As Boolean
    End Class

    Public Class ModuleActionCollection
        Inherits List(Of ModuleAction)

        Public Overloads Sub Add(id As Integer, title As String, cmdName As String, cmdArg As String, icon As String, url As String, useActionEvent As Boolean, secure As SecurityAccessLevel, visible As Boolean, newWindow As Boolean)
            Add(New ModuleAction With {.Title = title, .Url = url, .Secure = secure, .Visible = visible})
        End Sub
    End Class
End Namespace

Namespace Security
    Public Enum SecurityAccessLevel
        Edit
    End Enum

    Public Class PortalSecurity
        ' The site's stand-in sign-in keeps this flag in the visitor's session.
        Public Shared Function HasEditPermissions(moduleId As Integer) As Boolean
            Return HttpContext.Current.Session("Editor") IsNot Nothing
        End Function
    End Class
End Namespace

Namespace Common
    Public Module Globals
        ' The site's page showing the current module.
        Public Function NavigateURL() As String
            Dim request = HttpContext.Current.Request
            Return request.Path & If(request.QueryString("mid") Is Nothing, "", "?mid=" & request.QueryString("mid"))
        End Function
    End Module
End Namespace
