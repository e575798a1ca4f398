''' <summary>The rules that the jobs rest on: how boxes are read, the number panel, steps, key settings.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Opens a fresh page and clicks the button that opens the number panel, posting the given box
    ''' values with it.
    ''' </summary>
    Private Shared Function NumberPanel(button As String, ParamArray boxes() As String) As Browser
        Dim page As New Browser
        page.Click(button, boxes)
        Return page
    End Function

    <Fact>
    Public Sub NumberPanelTellsWhichNumbersExist()
        ' The label gives the range of numbers that exist: pages 1 to 2 for ward 1, book 1, while
        ' ward 3, which has no books, gets a fixed text instead.
        Assert.Equal("1～2頁まで", NumberPanel("btnPage", "txtWardCode", "1", "txtBookNum", "1").Text("lblInputNumArea"))
        Assert.Equal("空欄のみ有効", NumberPanel("btnBook", "txtWardCode", "3").Text("lblInputNumArea"))

        Dim page = NumberPanel("btnBook", "txtWardCode", "")
        ' Text decodes entities only, so the label's <br /> tag is still there in the compared
        ' text.
        Assert.Equal("投票区に0以上の値を<br />入力してください。", page.Text("lblInputNumArea"))
        Assert.Equal("cssInputNumberAreaAttention", page.CssClass("lblInputNumArea"))
        Assert.Equal("簿冊に0以上の値を<br />入力してください。", NumberPanel("btnPage", "txtWardCode", "1").Text("lblInputNumArea"))
    End Sub

    <Fact>
    Public Sub NumberPanelClampsTheBoxToItsWidth()
        ' The book value is clamped into the panel's box: 12345 becomes 9999, -5 becomes 0, and
        ' text that is not a number leaves the box empty.
        Assert.Equal("9999", NumberPanel("btnBook", "txtWardCode", "1", "txtBookNum", "12345").Value("txtInputNum"))
        Assert.Equal("0", NumberPanel("btnBook", "txtWardCode", "1", "txtBookNum", "-5").Value("txtInputNum"))
        Assert.Equal("", NumberPanel("btnBook", "txtWardCode", "1", "txtBookNum", "x").Value("txtInputNum"))
    End Sub

    <Fact>
    Public Sub BoxesAreReadAsStoredCodes()
        Dim page As New Browser

        ' A ward of "abc" acts like no ward at all: the first 10 of all records come back, with
        ' the next-page button.
        page.Click("btnSearch", "txtWardCode", "abc")
        Assert.Equal(10, page.Rows("sprList").Count)
        Assert.Contains("btnListPageNext", page.Html)
        ' The full-width digit is read as 2, so the town box shows "002" and its name, with the
        ' town's 4 records listed.
        page.Click("btnSearch", "txtTownCode", "２", "txtWardCode", "", "txtBookNum", "", "txtPageNum", "")
        Assert.Equal("002", page.Value("txtTownCode"))
        Assert.Equal("東町", page.Value("txtTownName"))
        Assert.Equal(4, page.Rows("sprList").Count)
    End Sub

    <Fact>
    Public Sub StepsBackSkipMissingNumbersAndStopAtTheFirst()
        Dim page As New Browser

        ' Book 4 has no records, so the previous-book step goes from book 5 to book 3.
        page.Click("btnSearchBookPrev", "txtWardCode", "1", "txtBookNum", "5")
        Assert.Equal({"01", "003", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})
        page.Click("btnSearchPagePrev", "txtBookNum", "1", "txtPageNum", "")
        Assert.Equal({"01", "001", "001"}, {page.Value("txtWardCode"), page.Value("txtBookNum"), page.Value("txtPageNum")})
        ' Book 1, page 1 is the first of ward 1, so there is no earlier page and the message is
        ' set.
        page.Click("btnSearchPagePrev")
        Assert.Equal("前の頁の情報は存在しません。", page.Value("hidMessage"))
    End Sub

    <Fact>
    Public Sub KeySettingsLockTownAndBookInputs()
        ' Sets every key setting to 0 for this test; the Finally block sets them back to 1 even
        ' when an assertion fails.
        Browser.Sql("COMMON", "UPDATE M_KEY_SETTING SET value = 0;")
        Try
            Dim page As New Browser
            Assert.Equal("cssButtonDE", page.CssClass("btnSelectTown"))
            Assert.Contains("disabled", page.Element("btnSelectTown"))
            Assert.Contains("readonly", page.Element("txtTownCode"))
            Assert.Equal({"cssTextNU", "cssNameNU", "cssTextNU"}, {page.CssClass("txtTownCode"), page.CssClass("txtTownName"), page.CssClass("txtBookNum")})
            Assert.Contains("disabled", page.Element("btnSearchBookNext"))

            ' With the town and book inputs locked, the page panel still opens and copies the
            ' entered value back to the page box.
            page.Click("btnPage", "txtWardCode", "1")
            page.Click("btnEndInputNum", "txtInputNum", "1")
            Assert.Equal("1", page.Value("txtPageNum"))
            Assert.Contains("disabled", page.Element("btnBook"))
            Assert.Contains("disabled", page.Element("btnSelectTown"))
            Assert.DoesNotContain("disabled", page.Element("btnPage"))
        Finally
            Browser.Sql("COMMON", "UPDATE M_KEY_SETTING SET value = 1;")
        End Try
    End Sub
End Class
