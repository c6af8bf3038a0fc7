' Admin settings form for the page counter module. On the first request Page_Load copies the
' module's stored settings into the text boxes and radio list, and falls back to defaults for the
' count, style and format. btnSave_Click writes every field back through ModuleController, then
' returns to the module's page. btnCancel_Click returns without saving. The counter view reads the
' same setting keys (CurrentCount, PageCountStyle, PageCountFormat, HeaderText, FooterText,
' CountAdmin), so key names here must stay in step with it.
Option Strict On
Option Explicit On 

Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports DotNetNuke.Common
Imports DotNetNuke.Services
Imports DotNetNuke.Entities
Imports DotNetNuke.Common.Utilities

''' <summary>
''' Derives from PortalModuleBase, so Settings, ModuleId and NavigateURL all refer to the module
''' instance being edited.
''' </summary>
Public Class viewAdmin
    Inherits DotNetNuke.Entities.Modules.PortalModuleBase


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Web Controls "
    Protected WithEvents Parent1FirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Parent1LastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Parent2FirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Parent2LastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Address As System.Web.UI.WebControls.TextBox
    Protected WithEvents City As System.Web.UI.WebControls.TextBox
    Protected WithEvents State As System.Web.UI.WebControls.TextBox
    Protected WithEvents Zip As System.Web.UI.WebControls.TextBox
    Protected WithEvents HomePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents Parent1MobilePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents Parent2MobilePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents EmergencyContactName As System.Web.UI.WebControls.TextBox
    Protected WithEvents EmergencyContactPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbPageCount As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The style is either a CSS class name wrapped in square brackets, like the default
    ''' [normalbold], or inline CSS text; the view tells the two apart by the leading bracket.
    ''' </summary>
    Protected WithEvents tbPageCountStyle As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Numeric pattern the view passes to Format; the default 0000000 pads a count of 42 to
    ''' 0000042.
    ''' </summary>
    Protected WithEvents tbPageCountFormat As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents tbHeader As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbFooter As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Item values are matched against the stored CountAdmin setting; the view counts
    ''' administrators only when the value is exactly Y.
    ''' </summary>
    Protected WithEvents rblCountAdmin As System.Web.UI.WebControls.RadioButtonList
#End Region

#Region " Event Handlers "
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Controls are filled only on first display, so on postback they keep what the user typed,
        ' which btnSave_Click then saves.
        If Me.IsPostBack = False Then
            If Not Settings("CurrentCount") Is Nothing Then
                tbPageCount.Text = CType(Settings("CurrentCount"), String)
            Else
                ' These defaults match the ones the view uses when no setting has been stored yet.
                tbPageCount.Text = "0"
            End If
            If Not Settings("PageCountStyle") Is Nothing Then
                tbPageCountStyle.Text = CType(Settings("PageCountStyle"), String)
            Else
                tbPageCountStyle.Text = "[normalbold]"
            End If
            If Not Settings("PageCountFormat") Is Nothing Then
                tbPageCountFormat.Text = CType(Settings("PageCountFormat"), String)
            Else
                tbPageCountFormat.Text = "0000000"
            End If
            ' Header and footer have no default; without a stored value the box is left unchanged.
            If Not Settings("HeaderText") Is Nothing Then
                tbHeader.Text = CType(Settings("HeaderText"), String)
            End If
            If Not Settings("FooterText") Is Nothing Then
                tbFooter.Text = CType(Settings("FooterText"), String)
            End If
            If Not Settings("CountAdmin") Is Nothing Then
                ' Clearing first drops any preset selection so at most one item ends up selected;
                ' if the stored value matches no item, nothing is selected.
                rblCountAdmin.ClearSelection()
                If Not rblCountAdmin.Items.FindByValue(CType(Settings("CountAdmin"), String)) Is Nothing Then
                    rblCountAdmin.Items.FindByValue(CType(Settings("CountAdmin"), String)).Selected = True
                End If
            End If
        End If

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' NavigateURL with no arguments goes back to the current page, discarding the edits.
        Response.Redirect(NavigateURL())
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
        With objModules
            ' The view reads the count back with CType to Integer, so only whole-number text is
            ' stored; any other text leaves the stored count as it was.
            Dim iCount As Integer
            If Integer.TryParse(tbPageCount.Text, iCount) Then
                .UpdateModuleSetting(Me.ModuleId, "CurrentCount", iCount.ToString)
            End If
            ' The selected item's value is stored as it stands; the view compares it to Y.
            .UpdateModuleSetting(Me.ModuleId, "CountAdmin", rblCountAdmin.SelectedItem.Value)
            .UpdateModuleSetting(Me.ModuleId, "PageCountStyle", tbPageCountStyle.Text)
            .UpdateModuleSetting(Me.ModuleId, "PageCountFormat", tbPageCountFormat.Text)
            ' Header and footer are stored as typed, empty text included, and the view assigns
            ' them directly to its labels.
            .UpdateModuleSetting(Me.ModuleId, "HeaderText", tbHeader.Text)
            .UpdateModuleSetting(Me.ModuleId, "FooterText", tbFooter.Text)
        End With
        ' Runs only after all settings are written; the redirect ends this request.
        Response.Redirect(NavigateURL())
    End Sub
#End Region

End Class
