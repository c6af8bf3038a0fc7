' Stand-in for DotNetNuke's page: loads this module's control that the query names, as the host does,
' shows its actions, and signs the visitor in or out as editor.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Linq
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Security

Namespace Framework
    ''' <summary>
    ''' Control keys, types and sources are read here from the module's .dnn manifest on every
    ''' request, whereas DotNetNuke reads them from the module definitions it stored in its database
    ''' when the module was installed.
    ''' </summary>
    Public Class DefaultPage
        Inherits Page

        Private Const ModuleFolder As String = "DesktopModules/GalnolioPageCounter/"
        Private Const PageModuleId As Integer = 1

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            If Request.QueryString("editor") IsNot Nothing Then
                If Request.QueryString("editor") = "1" Then Session("Editor") = True Else Session.Remove("Editor")
                Response.Redirect(Common.NavigateURL())
            End If
            Dim moduleId = If(Request.QueryString("mid") Is Nothing, PageModuleId, CInt(Request.QueryString("mid")))
            Dim editor = PortalSecurity.HasEditPermissions(moduleId)
            Dim controls = XDocument.Load(Server.MapPath(ModuleFolder & "GalnolioPageCounter.dnn")).Descendants("control")
            Dim control = controls.First(Function(c) CStr(c.Element("key")) = Request.QueryString("ctl"))
            If CStr(control.Element("type")) = "Edit" AndAlso Not editor Then
                control = controls.First(Function(c) c.Element("key") Is Nothing)
            End If
            Dim portalModule = CType(LoadControl(ModuleFolder & CStr(control.Element("src"))), PortalModuleBase)
            portalModule.ModuleId = moduleId
            Form.Controls.Add(portalModule)
            For Each action In portalModule.Actions
                If action.Visible AndAlso (action.Secure <> SecurityAccessLevel.Edit OrElse editor) Then
                    Form.Controls.Add(New HyperLink With {.Text = action.Title, .NavigateUrl = action.Url})
                End If
            Next
            Form.Controls.Add(New HyperLink With {
                .Text = If(editor, "Sign out", "Sign in as editor"),
                .NavigateUrl = Request.Path & "?mid=" & moduleId & "&editor=" & If(editor, "0", "1")})
        End Sub
    End Class
End Namespace
