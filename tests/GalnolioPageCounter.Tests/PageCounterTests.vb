Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The module's jobs, used through the site as a browser does. Each test has a module id of its own.</summary>
Public Class PageCounterTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' xUnit starts this one site for the whole class and every test shares it, so settings and
    ''' counts stored by one test stay in memory for the others.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(site As Site)
        Me.Site = site
    End Sub

    Private Function Visitor() As Browser
        ' Each Browser has its own HttpClient and so its own cookies and session, which makes
        ' every new Visitor an anonymous visitor.
        Return New Browser(Site)
    End Function

    Private Function Editor(mid As Integer) As Browser
        Dim browser = Visitor()
        ' The sign-in redirects to the module's page, so that view is loaded as an editor; while
        ' editors are not counted, it adds nothing, which is why an editor's first look still
        ' shows 0000001.
        browser.Get("/Default.aspx?mid=" & mid & "&editor=1")
        Return browser
    End Function

    Private Shared Function Count(page As String) As String
        ' The lazy match stops at the first closing span after the label, so a label holding an
        ' inline-styled span returns that inner tag too, and a missing label gives an empty
        ' string.
        Return Regex.Match(page, "_lblPageCounter""[^>]*>(.*?)</span>").Groups(1).Value
    End Function

    Private Shared Function Field(page As String, id As String) As String
        ' ASP.NET prefixes control names with their containers, so the field is found by a name
        ' ending in "$" and the ID; a missing field gives an empty value.
        Return Browser.Attribute(Regex.Match(page, "<input [^>]*name=""\w+\$" & id & """[^>]*>").Value, "value")
    End Function

    Private Shared Function AdminUrl(mid As Integer) As String
        Return "/Default.aspx?ctl=admin&mid=" & mid
    End Function

    <Fact>
    Public Sub EachFirstLoadRaisesTheCountInTheDefaultFormatAndStyle()
        Dim visitor = Me.Visitor()
        ' A module with no stored settings starts from zero, with the format 0000000 and the class
        ' normalbold.
        Assert.Contains("_lblPageCounter"" class=""normalbold"">0000001</span>", visitor.Get("/Default.aspx?mid=101"))
        Assert.Equal("0000002", Count(visitor.Get("/Default.aspx?mid=101")))
    End Sub

    <Fact>
    Public Sub APostbackOfTheViewDoesNotCountAgain()
        Dim visitor = Me.Visitor()
        Dim page = visitor.Get("/Default.aspx?mid=102")
        ' No field ends in "$none", so no button is sent and the post is a plain postback of the
        ' view.
        Assert.Equal("0000001", Count(visitor.Submit(page, "/Default.aspx?mid=102", "none")))
        Assert.Equal("0000002", Count(visitor.Get("/Default.aspx?mid=102")))
    End Sub

    <Fact>
    Public Sub EditorsAreCountedOnlyWhenCountAdminIsY()
        Visitor().Get("/Default.aspx?mid=103")
        Dim editor = Me.Editor(103)
        Assert.Equal("0000001", Count(editor.Get("/Default.aspx?mid=103")))
        ' Saving Y sends the editor back to the page, whose view now counts them: 1 becomes 2;
        ' after saving N the return view is not counted and 2 stays.
        Dim page = editor.Submit(editor.Get(AdminUrl(103)), AdminUrl(103), "btnSave", "rblCountAdmin", "Y")
        Assert.Equal("0000002", Count(page))
        page = editor.Submit(editor.Get(AdminUrl(103)), AdminUrl(103), "btnSave", "rblCountAdmin", "N")
        Assert.Equal("0000002", Count(page))
    End Sub

    <Fact>
    Public Sub TheAdminActionShowsOnlyToEditorsAndOpensTheAdminForm()
        ' The Admin action is marked Edit, and the page lists such actions only to editors.
        Assert.DoesNotContain(">Admin</a>", Visitor().Get("/Default.aspx?mid=104"))
        Dim editor = Me.Editor(104)
        Dim link = Regex.Match(editor.Get("/Default.aspx?mid=104"), "<a href=""([^""]*)"">Admin</a>")
        ' Attribute decodes the &amp; of the rendered href back to &.
        Assert.Equal("/Default.aspx?ctl=admin&mid=104", Browser.Attribute(link.Value, "href"))
        Assert.Contains("tbPageCount", editor.Get(Browser.Attribute(link.Value, "href")))
    End Sub

    <Fact>
    Public Sub TheAdminFormShowsDefaultsThenTheStoredSettings()
        Dim editor = Me.Editor(105)
        Dim form = editor.Get(AdminUrl(105))
        ' Square brackets around the style mark a CSS class name, as [big] gives class="big"
        ' further down.
        Assert.Equal({"0", "[normalbold]", "0000000", "", ""}, {"tbPageCount", "tbPageCountStyle", "tbPageCountFormat", "tbHeader", "tbFooter"}.Select(Function(id) Field(form, id)))
        Assert.Matches("value=""N"" checked", form)
        editor.Submit(form, AdminUrl(105), "btnSave", "tbPageCount", "7", "tbHeader", "Top", "rblCountAdmin", "Y")
        ' Save returned to the page, whose view counted the editor: 7 became 8.
        form = editor.Get(AdminUrl(105))
        Assert.Equal({"8", "Top"}, {Field(form, "tbPageCount"), Field(form, "tbHeader")})
        Assert.Matches("value=""Y"" checked", form)
    End Sub

    <Fact>
    Public Sub SaveStoresAllSettingsAndTheNextViewShowsThem()
        Dim editor = Me.Editor(106)
        ' The editor's return view is not counted because CountAdmin is still N, so the visitor's
        ' view raises 41 to 42, padded to three digits by the format 000.
        editor.Submit(editor.Get(AdminUrl(106)), AdminUrl(106), "btnSave", "tbPageCount", "41", "tbPageCountStyle", "[big]", "tbPageCountFormat", "000", "tbHeader", "Top", "tbFooter", "Bottom")
        Dim page = Visitor().Get("/Default.aspx?mid=106")
        ' The .*\s.* between spans lets each label sit on its own line while keeping the order
        ' header, count, footer.
        Assert.Matches("_lblHeaderText"">Top</span>.*\s.*_lblPageCounter"" class=""big"">042</span>.*\s.*_lblFooterText"">Bottom</span>", page)
        ' A count that is not a whole number is not stored: the count goes on from 42.
        editor.Submit(editor.Get(AdminUrl(106)), AdminUrl(106), "btnSave", "tbPageCount", "")
        Assert.Equal("043", Count(Visitor().Get("/Default.aspx?mid=106")))
    End Sub

    <Fact>
    Public Sub AStyleOutsideBracketsIsInlineCss()
        Dim editor = Me.Editor(107)
        editor.Submit(editor.Get(AdminUrl(107)), AdminUrl(107), "btnSave", "tbPageCountStyle", "color:red")
        ' Count returns the inline span with its text, so the closing tag is added back before
        ' comparing.
        Assert.Equal("<span style=""color:red"">0000001</span>", Count(Visitor().Get("/Default.aspx?mid=107")) & "</span>")
    End Sub

    <Fact>
    Public Sub CancelReturnsToThePageAndStoresNothing()
        Dim editor = Me.Editor(108)
        ' The visitor's view shows 0000001, proving 99 was not stored and the editor's return view
        ' was not counted.
        Dim page = editor.Submit(editor.Get(AdminUrl(108)), AdminUrl(108), "btnCancel", "tbPageCount", "99")
        Assert.Contains("_lblPageCounter", page)
        Assert.Equal("0000001", Count(Visitor().Get("/Default.aspx?mid=108")))
    End Sub
End Class
