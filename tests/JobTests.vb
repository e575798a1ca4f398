' Tests run one at a time: some change the stand-in's databases for a while.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test for each job of the page, on the sample data of db/sample.sql.</summary>
Public Class JobTests
    ''' <summary>
    ''' Opens a fresh page and clicks Search with the given box name / value pairs; boxes that are
    ''' not named keep the values the page rendered.
    ''' </summary>
    Private Shared Function Search(ParamArray boxes() As String) As Browser
        Dim page As New Browser
        page.Click("btnSearch", boxes)
        Return page
    End Function

    <Fact>
    Public Sub OpenShowsTitleCountAndLists()
        Dim page As New Browser

        Assert.Contains("抄本検索 令和8年12月1日登録選挙人名簿", page.Html)
        ' The title and the record count must already appear on the first GET, with no search
        ' done; the sample data holds 25 records.
        Assert.Contains("対象件数 25 件", page.Html)
        Assert.Equal("cssSearch", page.CssClass("btnSearch"))
        Assert.DoesNotContain("disabled", page.Element("btnSelectTown"))
        page.Click("btnSelectTown")
        ' The town chooser puts four code / name pairs in each row, so row 0 holds towns 001 to
        ' 004.
        Assert.Equal({"001", "中央町", "002", "東町", "003", "西町", "004", "南町"}, page.Rows("sprSelectTown")(0))
    End Sub

    <Fact>
    Public Sub SearchShowsFirstPageAndFillsBoxes()
        ' The boxes are posted as "1" and come back padded to the stored codes, e.g. town "001"
        ' and ward "01".
        Dim page = Search("txtTownCode", "1", "txtWardCode", "1", "txtBookNum", "1", "txtPageNum", "1")

        Assert.Equal(10, page.Rows("sprList").Count)
        Assert.Equal({"01", "001", "001", "1", "青木 一郎", "1950-01-10", "男", "中央町1丁目1番"}, page.Rows("sprList")(0))
        Assert.Equal("001", page.Value("txtTownCode"))
        Assert.Equal("中央町", page.Value("txtTownName"))
        Assert.Equal("01", page.Value("txtWardCode"))
        Assert.Equal("", page.Value("hidMessage"))
        Assert.Equal("cssSearch", page.CssClass("btnSearch"))

        ' A town beyond the first code / name pair replaces the name still shown.
        page.Click("btnSearch", "txtTownCode", "2", "txtWardCode", "", "txtBookNum", "", "txtPageNum", "")
        Assert.Equal("東町", page.Value("txtTownName"))

        ' The boxes come from the list's first row.
        page.Click("btnSearch", "txtTownCode", "", "txtWardCode", "4", "txtBookNum", "", "txtPageNum", "")
        ' Only the ward is given, so the book and page boxes are filled with 001 and 001 from the
        ' first row found for ward 04.
        Assert.Equal({"04", "001", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})

        page.Click("btnSearch", "txtTownCode", "", "txtWardCode", "3", "txtBookNum", "", "txtPageNum", "")
        ' Ward 3 has no records, so the message field is set and the list is emptied.
        Assert.Equal("該当する情報は存在しません。", page.Value("hidMessage"))
        Assert.Empty(page.Rows("sprList"))
    End Sub

    <Fact>
    Public Sub PagerMovesThroughTheList()
        ' With no boxes set, all 25 records are listed at 10 per page: page 2 starts at number 11
        ' and page 3 holds the last 5.
        Dim page = Search()

        page.Click("btnListPageNext")
        Assert.Equal("11", page.Rows("sprList")(0)(3))
        page.Click("btnListPageNext")
        Assert.Equal(5, page.Rows("sprList").Count)
        page.Click("btnListPageNext")
        Assert.Equal("次のページは存在しません。", page.Value("hidMessage"))
        ' Asking for a page after the last one sets the message but leaves page 3 on screen.
        Assert.Equal(5, page.Rows("sprList").Count)
        page.Click("btnListPagePrev")
        page.Click("btnListPagePrev")
        Assert.Equal("1", page.Rows("sprList")(0)(3))
        page.Click("btnListPagePrev")
        Assert.Equal("前のページは存在しません。", page.Value("hidMessage"))
    End Sub

    <Fact>
    Public Sub StepButtonsMoveToNeighboursThatHaveRecords()
        Dim page = Search("txtWardCode", "1", "txtBookNum", "3")

        ' Book 4 of ward 1 has no records, so the next-book step goes from book 3 straight to book
        ' 5.
        page.Click("btnSearchBookNext")
        Assert.Equal({"01", "005", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})
        Assert.Equal({"01", "005", "001"}, page.Rows("sprList")(0).Take(3).ToArray())
        page.Click("btnSearchWardNext")
        Assert.Equal({"02", "001", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})
        ' Ward 03 has no records, so the step goes from 02 to 04; from 04 there is no later ward,
        ' and the ward box stays 04.
        page.Click("btnSearchWardNext")
        Assert.Equal("04", page.Value("txtWardCode"))
        page.Click("btnSearchWardNext")
        Assert.Equal("次の投票区の情報は存在しません。", page.Value("hidMessage"))
        Assert.Equal("04", page.Value("txtWardCode"))
    End Sub

    <Fact>
    Public Sub ChoosingATownFillsCodeAndName()
        Dim page As New Browser

        page.Click("btnSelectTown", "txtWardCode", "4")
        Assert.Equal({"002", "東町", "003", "西町", "", "", "", ""}, page.Rows("sprSelectTown")(0))
        ' The posted selection starts with the row and column of the chosen cell: row 0, column 2
        ' holds code "003" in the filtered row above.
        page.Click("btnSelectDecisionTown", "sprSelectTown", "0,2,1,1")
        Assert.Equal("003", page.Value("txtTownCode"))
        Assert.Equal("西町", page.Value("txtTownName"))
        Assert.Equal("cssSearchAC", page.CssClass("btnSearch"))

        page.Click("btnSelectTown")
        ' Cancel closes the chooser and leaves the boxes as they were, while Clear empties both
        ' the code and the name.
        page.Click("btnSelectCancelTown")
        Assert.Equal("003", page.Value("txtTownCode"))
        page.Click("btnSelectTown")
        page.Click("btnSelectClearTown")
        Assert.Equal({"", ""}, {page.Value("txtTownCode"), page.Value("txtTownName")})
    End Sub

    <Fact>
    Public Sub ChoosingAPrecinctSearchesAtOnce()
        Dim page As New Browser

        ' Town 2 narrows the ward chooser to wards 02 and 04; choosing column 1 (ward 04) searches
        ' at once, so book 7 is replaced by 001 from the first row found.
        page.Click("btnSelectWard", "txtTownCode", "2", "txtBookNum", "7")
        Assert.Equal({"02", "04", "", ""}, page.Rows("sprSelectWard")(0))
        page.Click("btnSelectDecisionWard", "sprSelectWard", "0,1,1,1")
        Assert.Equal({"04", "001", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})
        Assert.Equal("東町", page.Value("txtTownName"))
        Assert.Single(page.Rows("sprList"))
        Assert.Equal("cssSearch", page.CssClass("btnSearch"))
    End Sub

    <Fact>
    Public Sub NumberPanelShowsRangeAndCopiesTheValueBack()
        Dim page As New Browser

        page.Click("btnBook", "txtWardCode", "1")
        ' Ward 1 has books 1 to 3 and 5, matching the step test above, where book 4 is skipped.
        Assert.Equal("1～3，5簿冊まで", page.Text("lblInputNumArea"))
        Assert.Contains("disabled", page.Element("btnSearch"))
        Assert.DoesNotContain("disabled", page.Element("btnEndInputNum"))
        page.Click("btnEndInputNum", "txtInputNum", "2")
        Assert.Equal("2", page.Value("txtBookNum"))
        Assert.DoesNotContain("disabled", page.Element("btnSearch"))
        Assert.DoesNotContain("disabled", page.Element("txtBookNum"))
        ' After End the panel is no longer rendered at all, and the buttons and boxes it disabled
        ' are enabled again.
        Assert.DoesNotContain("pnlInputNumber", page.Html)
    End Sub

    <Fact>
    Public Sub ClearEmptiesBoxesAndList()
        Dim page = Search("txtTownCode", "1", "txtWardCode", "1")

        page.Click("btnClear")
        Assert.Equal({"", "", "", "", ""}, {"txtTownCode", "txtTownName", "txtWardCode", "txtBookNum", "txtPageNum"}.Select(Function(id) page.Value(id)).ToArray())
        Assert.Empty(page.Rows("sprList"))
    End Sub

    <Fact>
    Public Sub PauseKeepsTheListAndItsSelectedRow()
        Dim page = Search("txtWardCode", "1", "txtBookNum", "1", "txtPageNum", "1")

        ' Row 2 of the list is posted as the selected cell; the pause view does not render the
        ' list table.
        page.Click("btnPause", "sprList", "2,0,1,1")
        Assert.Contains("btnEndPause", page.Html)
        Assert.DoesNotContain("sprList_t", page.Html)
        page.Click("btnEndPause")
        Assert.Equal(10, page.Rows("sprList").Count)
        ' After the pause ends, the same 10 rows come back and the first cell of row 2 carries the
        ' selection mark.
        Assert.Equal("*01", page.Rows("sprList")(2)(0))
    End Sub

    <Fact>
    Public Sub EndSignsOutAndGoesToLogin()
        Dim page As New Browser("login.aspx")

        ' A postback with no button in the sign-in page's form; HttpClient follows the redirect,
        ' so Url is the final address.
        page.Click(Nothing)
        Assert.EndsWith("/inspection.aspx", page.Url.AbsolutePath)
        Assert.Contains(page.Cookies.GetAllCookies(), Function(c) c.Name = ".ASPXAUTH" AndAlso c.Value.Length > 0)
        page.Click("btnEnd")
        Assert.EndsWith("/login.aspx", page.Url.AbsolutePath)
        Assert.DoesNotContain(page.Cookies.GetAllCookies(), Function(c) c.Name = ".ASPXAUTH" AndAlso c.Value.Length > 0)
    End Sub

    <Fact>
    Public Sub EditingABoxClearsTheList()
        Dim page = Search("txtWardCode", "1")

        ' Click(Nothing) with __EVENTTARGET set acts like the automatic postback sent when the
        ' book box is edited to 2.
        page.Click(Nothing, "__EVENTTARGET", "txtBookNum", "txtBookNum", "2")
        Assert.Empty(page.Rows("sprList"))
        Assert.Equal("cssSearchAC", page.CssClass("btnSearch"))
    End Sub

    <Fact>
    Public Sub RowMoveButtonsMoveTheSelection()
        ' The buttons work in the browser alone, so headless Chromium clicks them.
        Using chrome As New Chromium(Browser.Site & "inspection.aspx")
            chrome.Evaluate("document.getElementById('btnSearch').click()")
            ' The table has a header row plus 10 data rows, so 11 rows means the first search page
            ' has loaded.
            chrome.WaitFor("document.querySelectorAll('#sprList_t tr').length == 11")
            Assert.Equal("2,0,1,1", chrome.Evaluate("fpSpreadSelect('sprList', 1, 0); document.getElementById('btnRowMoveDown').click(); document.getElementById('sprList_sel').value"))
            ' Three up-moves from row 2 stop at row 0 rather than going past it.
            Assert.Equal("0,0,1,1", chrome.Evaluate("document.getElementById('btnRowMoveUp').click(); document.getElementById('btnRowMoveUp').click(); document.getElementById('btnRowMoveUp').click(); document.getElementById('sprList_sel').value"))
            ' rowIndex counts the header row, so data row 0 is at index 1.
            Assert.Equal("1", chrome.Evaluate("String(document.querySelector('#sprList_t td.fpSel').parentNode.rowIndex)"))
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseErrorShowsTheErrorView()
        ' Renaming the table makes the page's query fail on load; the Finally block renames it
        ' back even when an assertion fails, so the tests that follow find the table.
        Browser.Sql("ENTRY1", "ALTER TABLE E_ELNOLIO RENAME TO E_ELNOLIO_AWAY;")
        Try
            Dim page As New Browser
            Assert.Contains("データベースのエラーが発生しました。", page.Html)
            Assert.Contains("no such table: E_ELNOLIO", page.Text("lblDBErrorMsg"))
        Finally
            Browser.Sql("ENTRY1", "ALTER TABLE E_ELNOLIO_AWAY RENAME TO E_ELNOLIO;")
        End Try
    End Sub
End Class
