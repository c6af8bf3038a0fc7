' Page hit counter view for the module. On each first load, but not on postbacks, it reads the
' stored count and increments it unless CountAdmin is off and the visitor has edit permission. It
' then saves the count back to the module settings and shows it formatted and styled between
' optional header and footer text. Page_Init adds an Admin action that links to the admin edit
' control. DisplayPageCount handles presentation and calls GetCurrentCount once, and that call
' both reads and writes the CurrentCount setting.
Option Explicit On 

Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Services
Imports DotNetNuke.Entities
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security

Public Class viewPageCounter
    Inherits Entities.Modules.PortalModuleBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Web Controls "
    Protected WithEvents lblPageCounter As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderText As System.Web.UI.WebControls.Label
    Protected WithEvents lblFooterText As System.Web.UI.WebControls.Label
#End Region

#Region " Event Handlers "
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        ' The Admin menu action is shown at Edit security level and points to the control reached
        ' by EditUrl("admin").
        Me.Actions.Add(Me.GetNextActionID, "Admin", String.Empty, String.Empty, String.Empty, Me.EditUrl("admin"), False, DotNetNuke.Security.SecurityAccessLevel.Edit, True, False)
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Counting happens only on the first request, so postbacks within the module add no
        ' visits.
        If Me.IsPostBack = False Then
            DisplayPageCount()
            If Not Settings("HeaderText") Is Nothing Then
                lblHeaderText.Text = CType(Settings("HeaderText"), String)
            End If
            If Not Settings("FooterText") Is Nothing Then
                lblFooterText.Text = CType(Settings("FooterText"), String)
            End If
        End If
    End Sub
#End Region

#Region " Private Functions "
    Private Sub DisplayPageCount()
        Dim sFormat, sStyle As String
        Dim bDNNStyle As Boolean = True
        sStyle = "[normalbold]"
        sFormat = "0000000"
        If Not Settings("PageCountStyle") Is Nothing Then
            sStyle = CType(Settings("PageCountStyle"), String)
            ' A style that does not start with [ is treated as inline CSS text rather than a class
            ' name.
            If Not sStyle.StartsWith("[") Then
                bDNNStyle = False
            End If
        End If
        If Not Settings("PageCountFormat") Is Nothing Then
            sFormat = CType(Settings("PageCountFormat"), String)
        End If
        If bDNNStyle Then
            ' Strips the first and last characters, so [normalbold] becomes the CSS class
            ' normalbold.
            sStyle = sStyle.Substring(1, sStyle.Length - 2)
            Me.lblPageCounter.CssClass = sStyle
            ' Format applies the stored pattern: 42 with 0000000 gives 0000042, which is
            ' HTML-encoded before display.
            Me.lblPageCounter.Text = HttpUtility.HtmlEncode(Format(GetCurrentCount(), sFormat))
        Else
            ' For inline styles the style text is attribute-encoded into a span, e.g. color:red
            ' with 42 gives <span style="color:red">0000042</span>.
            Me.lblPageCounter.Text = "<span style=""" & HttpUtility.HtmlAttributeEncode(sStyle) & """>" & HttpUtility.HtmlEncode(Format(GetCurrentCount(), sFormat)) & "</span>"
        End If

    End Sub
    Private Function GetCurrentCount() As Integer
        Dim iCount As Integer = 0
        Dim bCountAdministrator As Boolean = False
        If Not Settings("CountAdmin") Is Nothing Then
            ' Only the exact value Y turns on counting of administrators; any other value leaves
            ' it off.
            If Settings("CountAdmin") = "Y" Then
                bCountAdministrator = True
            End If
        End If
        If Not Settings("CurrentCount") Is Nothing Then
            ' With no stored count the counter starts from 0, so the first counted visit shows 1.
            iCount = CType(Settings("CurrentCount"), Integer)
        End If
        If bCountAdministrator Then
            iCount += 1
        Else
            ' With CountAdmin off, users who have edit permission on this module are not counted.
            If Not PortalSecurity.HasEditPermissions(Me.ModuleId) Then
                iCount += 1
            End If
        End If
        Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
        ' The setting is saved on every call, even when the count did not change.
        objModules.UpdateModuleSetting(Me.ModuleId, "CurrentCount", iCount.ToString)
        Return iCount
    End Function
#End Region

End Class
