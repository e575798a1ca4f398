' Drives a search page over the E_ELNOLIO table, narrowing rows by town code, precinct, book and
' page and showing them through list routines inherited from clsListPage. Page_Init hands the
' page's controls to the base class fields, and the first Page_Load opens one connection to
' prepare the list layout, switch off inputs the settings disallow, fill the town and precinct
' pickers and show the row count. Later postbacks either edit criteria, which clears the list and
' marks the Search button active, or run DoSearch, which turns the boxes into a WHERE clause.
' Session keys carry a search counter and the last filter used for each picker and number hint, so
' unchanged requests skip the database. A MultiView switches between the main, picker, pause and
' error views.
Imports System.Data.SqlClient

Partial Public Class inspection
    Inherits clsListPage

#Region "定数・列挙"
    ''' <summary>
    ''' Indexes into mtvInspection's views; DB_ERROR is also handed to the base class as the view to
    ''' show on a database error.
    ''' </summary>
    Private Enum enmViewIndex As Integer
        INSPECTION_MAIN = 0
        SELECT_TOWN = 1
        SELECT_WARD = 2
        INSPECTION_PAUSE = 3
        DB_ERROR = 4
    End Enum

    ''' <summary>
    ''' Values follow 10 + level * 2 for moving back and 10 + level * 2 + 1 for moving forward, with
    ''' level 0 for precinct, 1 for book and 2 for page; the aliases share these numbers.
    ''' btnSearchMove_Click relies on this arithmetic and on the &gt;= ordering: PAGE_INCREASE (15)
    ''' is at least SECTION_BOOK (12), so the precinct and book levels are matched by equality
    ''' during a page move.
    ''' </summary>
    Private Enum enmSearchAction As Integer
        NORMAL = 0
        SECTION_WARD = 10
        SECTION_NUMBER = 10
        WARD_DECREASE = 10
        WARD_INCREASE = 11
        SECTION_BOOK = 12
        BOOK_DECREASE = 12
        BOOK_INCREASE = 13
        SECTION_PAGE = 14
        PAGE_DECREASE = 14
        PAGE_INCREASE = 15
    End Enum

    ''' <summary>
    ''' Both are True, so a completed move query and a successful precinct pick each run DoSearch at
    ''' once instead of waiting for the Search button.
    ''' </summary>
    Private Const IS_DIRECT_SEARCH_OF_MOVE_PAGE As Boolean = True
    Private Const IS_DIRECT_SEARCH_OF_WARD_BUTTON As Boolean = True

    ''' <summary>
    ''' The active search class is set whenever the criteria change without a search; the normal
    ''' class is restored by DoSearch and btnClear_Click.
    ''' </summary>
    Private Const cCssSearchNormal As String = "cssSearch"
    Private Const cCssSearchActive As String = "cssSearchAC"
    Private Const cCssNumAreaNormal As String = "cssInputNumberArea"
    Private Const cCssNumAreaAttention As String = "cssInputNumberAreaAttention"

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' CType throws InvalidCastException if the request's profile is not a DefaultProfile.
    ''' </summary>
    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property
    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property
#End Region
#Region "フォームイベント"
    ''' <summary>
    ''' Points the base class fields at this page's controls so the inherited list, pager and error
    ''' routines can reach them; Init runs before Load and before every click handler.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        mMultiView = mtvInspection
        mDBErrorIndex = CInt(enmViewIndex.DB_ERROR)
        mDBErrorMsg = lblDBErrorMsg
        mList = sprList
        mListBase = pnlListBase
        mPagerBase = pnlListMovePage
        mPagerPrev = btnListPagePrev
        mPagerNext = btnListPageNext
        mResetScroll = hidResetScroll
    End Sub
    ''' <summary>
    ''' Sets the main title on every request; the picker and pause handlers overwrite it afterwards
    ''' when they switch views.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Header.Title = GetMainViewTitle()

        If IsPostBack Then
            ' The hidden message field is taken straight from the posted form, and the town name
            ' is restored from the request when one was posted, so both carry the client's values
            ' on postbacks.
            hidMessage.Value = Request.Form("hidMessage")
            If Me.Request("txtTownName") IsNot Nothing Then
                txtTownName.Text = Me.Request("txtTownName")
            End If
        Else
            ' First visit only: each step below runs only if every earlier step succeeded, while
            ' the connection is closed and any error message shown whatever happened.
            Dim isNoErrOccured As Boolean = True
            Dim strErrMsg As String = String.Empty
            Dim pConnection As SqlConnection
            Dim pFlagShow() As Integer = Nothing
            Dim intKeyPointUseTownCode As Integer = 1
            Dim intKeyPointUseNumberBook As Integer = 1

            btnSearch.CssClass = cCssSearchNormal

            sprList.UseClipboard = False
            sprSelectTown.UseClipboard = False
            sprSelectWard.UseClipboard = False

            sprList.RenderCSSClass = True
            sprSelectTown.RenderCSSClass = True
            sprSelectWard.RenderCSSClass = True

            lblInputNumArea.Text = String.Empty
            lblInputNumArea.CssClass = cCssNumAreaNormal

            ' Session.Add overwrites an existing item, so a fresh load resets the search counter
            ' to 0 and empties every remembered filter. The empty filters equal the empty filter
            ' used to fill the pickers below, so opening a picker while its filtering box is still
            ' empty needs no query.
            Session.Add("S_PAGE", 0)
            Session.Add("S_LAST_TOWN_FIND", String.Empty)
            Session.Add("S_LAST_WARD_FIND", String.Empty)
            Session.Add("S_LAST_BOOK_FIND", String.Empty)
            Session.Add("S_LAST_PAGE_FIND", String.Empty)
            Session.Add("S_NUM_AREA_MESSAGE_BOOK", String.Empty)
            Session.Add("S_NUM_AREA_MESSAGE_PAGE", String.Empty)

            pConnection = CreateConnection()
            strErrMsg = OpenConnection(pConnection)
            isNoErrOccured = (strErrMsg.Length = 0)

            If isNoErrOccured Then
                strErrMsg = SetListLayout(pConnection, enmSpreadLayout.LIST)
                isNoErrOccured = (strErrMsg.Length = 0)
            End If

            If isNoErrOccured Then
                ' The two key-point settings start at 1 and are filled by this call; any other
                ' value afterwards disables the matching inputs. A Nothing result counts as
                ' failure, with the message left in strErrMsg.
                pFlagShow = GetFlagShowAndUseKey(pConnection, strErrMsg, intKeyPointUseNumberBook, intKeyPointUseTownCode, Integer.MinValue)
                isNoErrOccured = (pFlagShow IsNot Nothing)
            End If

            If isNoErrOccured Then
                ' The DE suffix on a button's CSS class doubles as a marker: btnEndInputNum_Click
                ' looks for it to disable these buttons again after enabling the whole view.
                If intKeyPointUseTownCode <> 1 Then
                    btnSelectTown.Enabled = False
                    btnSelectTown.CssClass &= "DE"
                    txtTownCode.ReadOnly = True
                    txtTownCode.CssClass &= "NU"
                    txtTownName.CssClass &= "NU"
                End If
                If intKeyPointUseNumberBook <> 1 Then
                    btnBook.Enabled = False
                    btnBook.CssClass &= "DE"
                    btnSearchBookPrev.Enabled = False
                    btnSearchBookPrev.CssClass &= "DE"
                    btnSearchBookNext.Enabled = False
                    btnSearchBookNext.CssClass &= "DE"
                    txtBookNum.ReadOnly = True
                    txtBookNum.CssClass &= "NU"
                End If
            End If

            If isNoErrOccured Then
                ' Runs on the same connection, before the picker and count queries that follow.
                strErrMsg = ChangeUseDB(mEntryCount, pConnection)
                isNoErrOccured = (strErrMsg.Length = 0)
            End If

            If isNoErrOccured Then
                Dim pTable As DataTable

                ' Index 0 fills the town picker and index 1 the precinct picker, both with an
                ' empty filter; each table is disposed once copied into its spread.
                pTable = GetTableArea(pConnection, 0, strErrMsg, "")
                isNoErrOccured = (pTable IsNot Nothing)
                If isNoErrOccured Then
                    SetSelectItems(sprSelectTown, pTable, 0)
                    pTable.Dispose()
                    pTable = Nothing
                End If
            End If

            If isNoErrOccured Then
                Dim pTable As DataTable

                pTable = GetTableArea(pConnection, 1, strErrMsg, "")
                isNoErrOccured = (pTable IsNot Nothing)
                If isNoErrOccured Then
                    SetSelectItems(sprSelectWard, pTable, 1)
                    pTable.Dispose()
                    pTable = Nothing
                End If
            End If

            If isNoErrOccured Then
                ' Success is an empty message, checked here as a length below 1.
                strErrMsg = ShowAreaDataCount(pConnection, pFlagShow)
                isNoErrOccured = (strErrMsg.Length < 1)
            End If

            ' Reached on success and failure alike; strErrMsg holds the first failure's message
            ' because the later steps were skipped.
            CloseConnection(pConnection)
            pConnection = Nothing
            If strErrMsg.Length > 0 Then SetDBError(strErrMsg)
        End If
    End Sub
#End Region
#Region "コントロールイベント"
    ''' <summary>
    ''' Empties all five criteria boxes and the list; the Search button returns to normal because no
    ''' search is pending.
    ''' </summary>
    Protected Sub btnClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.Click

        txtTownCode.Text = String.Empty
        txtTownName.Text = String.Empty
        txtWardCode.Text = String.Empty
        txtBookNum.Text = String.Empty
        txtPageNum.Text = String.Empty

        btnSearch.CssClass = cCssSearchNormal

        Me.ClearList()
    End Sub
    ''' <summary>
    ''' Stores the list's first selected row as its active row, or Integer.MinValue when nothing is
    ''' selected, before the pause view hides the list; the pause title is taken from the resume
    ''' button's text.
    ''' </summary>
    Protected Sub btnPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPause.Click
        Dim pModel As FarPoint.Web.Spread.Model.ISheetSelectionModel
        Dim pSheet As FarPoint.Web.Spread.SheetView

        pSheet = sprList.ActiveSheetView
        pModel = pSheet.SelectionModel
        If pModel.Count > 0 Then
            pSheet.ActiveRow = pModel.Item(0).Row
        Else
            pSheet.ActiveRow = Integer.MinValue
        End If

        pSheet = Nothing

        mtvInspection.ActiveViewIndex = CInt(enmViewIndex.INSPECTION_PAUSE)
        Me.Header.Title = btnEndPause.Text
    End Sub
    Protected Sub btnEndPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEndPause.Click
        mtvInspection.ActiveViewIndex = CInt(enmViewIndex.INSPECTION_MAIN)
        Me.Header.Title = GetMainViewTitle()
    End Sub
    ''' <summary>
    ''' Clears the list and logs out through the base class before session and view state are wiped;
    ''' Response.Redirect with one argument ends the request, so nothing after it runs.
    ''' </summary>
    Protected Sub btnEnd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEnd.Click

        Me.ClearList()
        MyBase.LoginSetOut()
        Me.Session.Clear()
        Me.ViewState.Clear()

        Me.Response.Redirect("login.aspx")

    End Sub
    ''' <summary>
    ''' Opens the number input panel for the book or page box, first showing which values exist. The
    ''' book hint filters by town and precinct, the page hint by town, precinct and book. That
    ''' filter is joined into a key such as 12.3 or 12.3.5 and compared with the last key in
    ''' session, so an unchanged key reuses the saved hint instead of querying.
    ''' </summary>
    Protected Sub btnNumber_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBook.Click, btnPage.Click
        Dim pButton As System.Web.UI.WebControls.Button
        Dim blnIsChangeFind As Boolean
        Dim strErrMsg As String
        Dim strSessionKey As String
        Dim strInputNumberValue As String
        Dim pInputTarget As System.Web.UI.WebControls.TextBox

        pButton = CType(sender, System.Web.UI.WebControls.Button)

        Dim isBook As Boolean = pButton.Equals(btnBook)
        If isBook Then
            strSessionKey = "S_LAST_BOOK_FIND"
        Else
            strSessionKey = "S_LAST_PAGE_FIND"
        End If

        Dim strTownCode As String
        Dim strWardAndBooks() As String
        Dim pFind As String

        strTownCode = GetSearchTownCode()
        strWardAndBooks = GetSearchNumberCodes()
        pFind = strTownCode & "." & strWardAndBooks(0)
        If isBook Then
            ' Dropping the book code keeps the book hint from filtering on the book box itself.
            strWardAndBooks(1) = String.Empty
        Else
            pFind &= "." & strWardAndBooks(1)
        End If
        blnIsChangeFind = (GetSessionStr(strSessionKey).Equals(pFind) = False)
        strErrMsg = SetInputNumberAreaMessage(blnIsChangeFind, isBook, strTownCode, strWardAndBooks(0), strWardAndBooks(1))

        ' Only a database failure stops here; a missing precinct or book is reported in the hint
        ' label and the panel still opens.
        If strErrMsg.Length > 0 Then
            SetDBError(strErrMsg)
            Exit Sub
        End If
        ' Saved after a successful return, so the next click with the same key reads the stored
        ' hint.
        SaveSessionStr(strSessionKey, pFind)

        Dim intInputValue As Integer = Integer.MinValue
        pInputTarget = Nothing

        If isBook Then
            pInputTarget = txtBookNum
        Else
            pInputTarget = txtPageNum
        End If
        strInputNumberValue = pInputTarget.Text.Trim()

        ' Pre-fills the panel with the box's current number, clamped to 0 and to one below
        ' 10^(MaxLength + 1); with MaxLength 3 the limit is 10000, so 12345 becomes 9999 and -4
        ' becomes 0. When nothing is parsed the value stays Integer.MinValue and the field shows
        ' empty.
        If strInputNumberValue.Length > 0 Then
            If TryIntegerParse(strInputNumberValue, intInputValue) = True Then
                Dim intUpperLimit As Integer

                intUpperLimit = CInt(10.0 ^ (pInputTarget.MaxLength + 1))
                If intInputValue < 0 Then
                    intInputValue = 0
                ElseIf intInputValue >= intUpperLimit Then
                    intInputValue = intUpperLimit - 1
                End If
            End If
        End If
        If intInputValue = Integer.MinValue Then
            txtInputNum.Value = String.Empty
        Else
            txtInputNum.Value = intInputValue.ToString
        End If
        ' The panel copies the target box's length limit and takes the pressed button's caption as
        ' its title; btnEndInputNum_Click later compares that title with btnBook.Text to tell book
        ' from page.
        txtInputNum.MaxLength = pInputTarget.MaxLength

        lblInputNumTitle.Text = pButton.Text
        pnlInputNumber.Visible = True
        ' Every control in the main view stays disabled while the panel is open;
        ' btnEndInputNum_Click enables them again.
        ChangeControlsEnabled(mtvInspection.Views(CInt(enmViewIndex.INSPECTION_MAIN)), False)

    End Sub
    ''' <summary>
    ''' Closes the number panel. The entered number and the box's current number are compared as
    ''' parsed integers, and only a difference clears the list and marks Search as pending.
    ''' </summary>
    Protected Sub btnEndInputNum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEndInputNum.Click
        Dim intInputNo As Integer = Integer.MinValue
        Dim intCurrentNo As Integer = Integer.MinValue
        Dim dtfFormatGG As System.Globalization.DateTimeFormatInfo

        dtfFormatGG = GetFormatGG()
        If lblInputNumTitle.Text.Equals(btnBook.Text) Then
            TryIntegerParse(txtBookNum.Text, dtfFormatGG, intCurrentNo)
        Else
            TryIntegerParse(txtPageNum.Text, dtfFormatGG, intCurrentNo)
        End If
        TryIntegerParse(txtInputNum.Value, dtfFormatGG, intInputNo)

        If intCurrentNo <> intInputNo Then
            Me.ClearList()
            btnSearch.CssClass = cCssSearchActive
        End If

        If lblInputNumTitle.Text.Equals(btnBook.Text) Then
            ' The panel's text is copied as entered, not the parsed value.
            txtBookNum.Text = txtInputNum.Value
        Else
            txtPageNum.Text = txtInputNum.Value
        End If
        ' Enabling the whole view also enables buttons Page_Load switched off, so those carrying
        ' the DE class marker are disabled again.
        ChangeControlsEnabled(mtvInspection.Views(CInt(enmViewIndex.INSPECTION_MAIN)), True)
        If btnSelectTown.CssClass.IndexOf("DE") >= 0 Then
            btnSelectTown.Enabled = False
        End If
        If btnBook.CssClass.IndexOf("DE") >= 0 Then
            btnBook.Enabled = False
            btnSearchBookPrev.Enabled = False
            btnSearchBookNext.Enabled = False
        End If
        pnlInputNumber.Visible = False
    End Sub
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        DoSearch()
    End Sub

    ''' <summary>
    ''' Moves the criteria to the previous or next precinct, book or page that has rows, then
    ''' searches. One TOP 1 query does this: levels above the moved one must equal their boxes, the
    ''' moved level is bounded by its current value, and lower levels are free. Example: moving back
    ''' from book 5 in precinct 3 filters precinct = 3 and book below 5, sorts book DESC, and
    ''' returns book 4 with its lowest page if book 4 has rows.
    ''' </summary>
    Protected Sub btnSearchMove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchWardPrev.Click, btnSearchWardNext.Click, btnSearchBookPrev.Click, btnSearchBookNext.Click, btnSearchPagePrev.Click, btnSearchPageNext.Click
        Dim pButton As System.Web.UI.WebControls.Button
        Dim iAction As enmSearchAction = enmSearchAction.NORMAL

        ' The list is cleared before any query, so it stays empty if the move fails.
        Me.ClearList()
        btnSearch.CssClass = cCssSearchActive

        pButton = CType(sender, System.Web.UI.WebControls.Button)
        If (pButton.Equals(btnSearchWardPrev)) Then
            iAction = enmSearchAction.SECTION_NUMBER
        ElseIf (pButton.Equals(btnSearchWardNext)) Then
            iAction = enmSearchAction.WARD_INCREASE
        ElseIf (pButton.Equals(btnSearchBookPrev)) Then
            iAction = enmSearchAction.SECTION_BOOK
        ElseIf (pButton.Equals(btnSearchBookNext)) Then
            iAction = enmSearchAction.BOOK_INCREASE
        ElseIf (pButton.Equals(btnSearchPagePrev)) Then
            iAction = enmSearchAction.SECTION_PAGE
        ElseIf (pButton.Equals(btnSearchPageNext)) Then
            iAction = enmSearchAction.PAGE_INCREASE
        Else
            Exit Sub
        End If

        Dim strTownCode As String
        Dim numWardAndBooks() As Integer
        Dim nBaseOfSearchs() As Integer

        strTownCode = GetSearchTownCode()
        numWardAndBooks = GetSearchNumbers()

        ' Forgets levels below the moved one: a page move keeps all three numbers, a book move
        ' drops the page, and a precinct move drops book and page.
        Select Case iAction
            Case Is >= enmSearchAction.SECTION_PAGE
                'それ以外はなし
            Case Is >= enmSearchAction.SECTION_BOOK
                numWardAndBooks(2) = Integer.MinValue
            Case Is >= enmSearchAction.SECTION_NUMBER
                numWardAndBooks(1) = Integer.MinValue
                numWardAndBooks(2) = Integer.MinValue
        End Select

        Dim intUpperLimit As Integer
        Dim pConnection As SqlConnection
        Dim pCode() As String
        Dim sortOrder() As String
        Dim strSql As String, strWhere As String
        Dim strErrMsg As String
        Dim isSuccess As Boolean = True
        Dim pFlagShow() As Integer = Nothing
        Dim pTable As DataTable
        Dim blnIsQueryDone As Boolean = False

        strErrMsg = String.Empty
        pConnection = CreateConnection()
        strErrMsg = OpenConnection(pConnection)
        isSuccess = (strErrMsg.Length = 0)

        If isSuccess Then
            pFlagShow = GetFlagShow(pConnection, strErrMsg)
            isSuccess = (pFlagShow IsNot Nothing)
        End If

        If isSuccess Then
            strErrMsg = ChangeUseDB(mEntryCount, pConnection)
            isSuccess = (strErrMsg.Length = 0)
        End If

        blnIsQueryDone = False
        If isSuccess Then
            ' The column expressions carry spaces on both sides, so the concatenations below that
            ' add no spaces still form valid SQL.
            ReDim pCode(2)
            pCode(0) = " CAST(d.[d_tou] AS Integer) "
            pCode(1) = " CAST(d.[d_bo] AS Integer) "
            pCode(2) = " CAST(d.[d_pj] AS Integer) "

            ReDim sortOrder(2)

            ' Upper bound for the moved level, 10^(MaxLength + 1) of its box; MaxLength 2 gives
            ' 1000.
            Select Case iAction
                Case Is >= enmSearchAction.SECTION_PAGE
                    intUpperLimit = CInt(10.0 ^ (txtPageNum.MaxLength + 1))
                Case Is >= enmSearchAction.SECTION_BOOK
                    intUpperLimit = CInt(10.0 ^ (txtBookNum.MaxLength + 1))
                Case Else
                    intUpperLimit = CInt(10.0 ^ (txtWardCode.MaxLength + 1))
            End Select

            ' Lowest number a level may take when moving; a current value below it, such as
            ' Integer.MinValue from an empty box, counts as having no current value.
            ReDim nBaseOfSearchs(2)
            nBaseOfSearchs(0) = 0
            nBaseOfSearchs(1) = 1
            nBaseOfSearchs(1) = 1

            strSql = "SELECT TOP 1"
            strSql &= pCode(0) & "AS [投票区]"
            strSql &= "," & pCode(1) & "AS [簿冊]"
            strSql &= "," & pCode(2) & "AS [頁]"
            strSql &= " FROM E_ELNOLIO d"
            ' Conditions are appended with AND, so the text from GetAreaSqlWhere must already open
            ' a WHERE clause; the list state filter and the town code, with quotes doubled, narrow
            ' it further.
            strSql &= GetAreaSqlWhere()

            strWhere = GetListStateWhereSql(pFlagShow)
            If strWhere.Length > 0 Then
                strSql &= " AND " & strWhere
            End If

            If strTownCode.Length > 0 Then
                strSql &= " AND d.[d_maticd] = '" & strTownCode.Replace("'", "''") & "'"
            End If

            ' For the moved level going back, values below the current one are taken and sorted
            ' DESC to reach the nearest, or with no current value the whole range is taken
            ' ascending. Going forward takes values above the current one, or above the base,
            ' ascending. A level above the moved one is pinned by equality, and an empty box
            ' pinned this way puts Integer.MinValue into the condition.
            For iIndex As Integer = 0 To numWardAndBooks.Length - 1
                Select Case iAction
                    ' For precinct (iIndex 0) the cases are 10, 11 and 12 or more; for book 12, 13
                    ' and 14 or more; for page 14, 15 and 16 or more, which no action reaches, so
                    ' levels below the moved one get no condition and no sort order.
                    Case enmSearchAction.SECTION_NUMBER + iIndex * 2
                        If numWardAndBooks(iIndex) >= nBaseOfSearchs(iIndex) Then
                            strSql &= " AND" & pCode(iIndex) & "< " & numWardAndBooks(iIndex).ToString
                            sortOrder(iIndex) = "DESC"
                        Else
                            strSql &= " AND" & pCode(iIndex) & "< " & intUpperLimit.ToString
                            sortOrder(iIndex) = "ASC"
                        End If
                        strSql &= " AND" & pCode(iIndex) & "> " & (nBaseOfSearchs(iIndex) - 1).ToString
                    Case enmSearchAction.SECTION_NUMBER + iIndex * 2 + 1
                        If numWardAndBooks(iIndex) >= nBaseOfSearchs(iIndex) Then
                            strSql &= " AND" & pCode(iIndex) & "> " & numWardAndBooks(iIndex).ToString
                        Else
                            strSql &= " AND" & pCode(iIndex) & "> " & (nBaseOfSearchs(iIndex) - 1).ToString
                        End If
                        strSql &= " AND" & pCode(iIndex) & "< " & intUpperLimit.ToString
                        sortOrder(iIndex) = "ASC"
                    Case Is >= enmSearchAction.SECTION_NUMBER + (iIndex + 1) * 2
                        strSql &= " AND" & pCode(iIndex) & "= " & numWardAndBooks(iIndex).ToString
                        sortOrder(iIndex) = "ASC"
                End Select
            Next

            ' Grouping on all three expressions makes TOP 1 return one distinct precinct, book and
            ' page combination; a level with no sort order falls back to ascending.
            strSql &= " GROUP BY"
            strSql &= pCode(0)
            strSql &= "," & pCode(1)
            strSql &= "," & pCode(2)

            strSql &= "ORDER BY"
            strSql &= pCode(0) & sortOrder(0)
            strSql &= "," & pCode(1) & sortOrder(1)
            strSql &= "," & pCode(2) & sortOrder(2)
            strSql &= ";"

            ' A Nothing table means a query error, reported below through strErrMsg.
            pTable = GetTable(strSql, pConnection, strErrMsg)
            isSuccess = (pTable IsNot Nothing)
            If isSuccess Then
                ' With a row, the three numbers replace the criteria boxes; without one, a message
                ' names the direction and level that had nothing and the boxes keep their values.
                If pTable.Rows.Count >= 1 Then
                    'データあり
                    numWardAndBooks(0) = CInt(pTable.Rows(0).Item("投票区"))
                    numWardAndBooks(1) = CInt(pTable.Rows(0).Item("簿冊"))
                    numWardAndBooks(2) = CInt(pTable.Rows(0).Item("頁"))
                Else
                    'データなし
                    Select Case iAction
                        Case enmSearchAction.SECTION_NUMBER
                            hidMessage.Value = "前の投票区の情報は存在しません。"
                        Case enmSearchAction.WARD_INCREASE
                            hidMessage.Value = "次の投票区の情報は存在しません。"
                        Case enmSearchAction.SECTION_BOOK
                            hidMessage.Value = "前の簿冊の情報は存在しません。"
                        Case enmSearchAction.BOOK_INCREASE
                            hidMessage.Value = "次の簿冊の情報は存在しません。"
                        Case enmSearchAction.SECTION_PAGE
                            hidMessage.Value = "前の頁の情報は存在しません。"
                        Case enmSearchAction.PAGE_INCREASE
                            hidMessage.Value = "次の頁の情報は存在しません。"
                    End Select
                    ' Clearing isSuccess keeps the boxes unchanged but sets no error text, so no
                    ' error view opens.
                    isSuccess = False
                End If
                pTable.Clear()
                pTable.Dispose()
                pTable = Nothing
                If (isSuccess) Then
                    txtWardCode.Text = numWardAndBooks(0).ToString
                    txtBookNum.Text = numWardAndBooks(1).ToString
                    txtPageNum.Text = numWardAndBooks(2).ToString
                End If
                ' Set even when no row matched, so the search below still runs on the unchanged
                ' boxes.
                blnIsQueryDone = True
            End If
        End If

        CloseConnection(pConnection)
        pConnection = Nothing
        If strErrMsg.Length > 0 Then SetDBError(strErrMsg)

        If blnIsQueryDone And IS_DIRECT_SEARCH_OF_MOVE_PAGE Then
            DoSearch()
        End If


    End Sub
    ''' <summary>
    ''' Both list pager buttons share this handler and pass their sender to the base routine, which
    ''' hands back either an error, shown in the error view, or a message for the hidden field.
    ''' </summary>
    Protected Sub btnListPagePrev_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnListPagePrev.Click, btnListPageNext.Click
        Dim strErrMsg As String
        Dim strMessage As String

        strMessage = String.Empty
        strErrMsg = ActionListPageButton(sender, strMessage, "")
        If strErrMsg.Length > 0 Then
            SetDBError(strErrMsg)
        ElseIf strMessage.Length > 0 Then
            hidMessage.Value = strMessage
        End If
    End Sub
    ''' <summary>
    ''' Opens the town or precinct picker. The town picker is filtered by the precinct code and the
    ''' precinct picker by the town code; the spread is reloaded only when that filter differs from
    ''' the last one saved in session, so reopening with the same criteria runs no query.
    ''' </summary>
    Protected Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectTown.Click, btnSelectWard.Click
        Dim strTarget As String
        Dim strFind As String
        Dim blnIsChangeFind As Boolean
        Dim blnIsTown As Boolean
        Dim pModel As FarPoint.Web.Spread.Model.ISheetSelectionModel
        Dim pSheet As FarPoint.Web.Spread.SheetView

        ' Keeps the list's first selected row as its active row while another view is shown, as
        ' btnPause_Click does.
        pSheet = sprList.ActiveSheetView
        pModel = pSheet.SelectionModel
        If pModel.Count > 0 Then
            pSheet.ActiveRow = pModel.Item(0).Row
        Else
            pSheet.ActiveRow = Integer.MinValue
        End If

        pSheet = Nothing
        blnIsTown = sender.Equals(btnSelectTown)
        If blnIsTown Then
            strTarget = GetSessionStr("S_LAST_TOWN_FIND")
            strFind = GetSearchNumberCode(0)
        Else
            strTarget = GetSessionStr("S_LAST_WARD_FIND")
            strFind = GetSearchTownCode()
        End If
        blnIsChangeFind = (strFind.Equals(strTarget) = False)
        If blnIsChangeFind Then
            Dim isSuccess As Boolean
            Dim strErrMsg As String
            Dim pTable As DataTable
            Dim pConnection As SqlConnection

            pTable = Nothing
            ' This path passes mEntryCount when creating the connection instead of calling
            ' ChangeUseDB afterwards.
            pConnection = CreateConnection(mEntryCount)
            strErrMsg = OpenConnection(pConnection)
            isSuccess = (strErrMsg.Length = 0)
            If isSuccess And blnIsTown Then
                pTable = GetTableArea(pConnection, 0, strErrMsg, strFind)
                isSuccess = (pTable IsNot Nothing)
                If isSuccess Then
                    SetSelectItems(sprSelectTown, pTable, 0)
                    pTable.Dispose()
                    pTable = Nothing
                    SaveSessionStr("S_LAST_TOWN_FIND", strFind)
                End If
            End If
            If isSuccess And blnIsTown = False Then
                pTable = GetTableArea(pConnection, 1, strErrMsg, strFind)
                isSuccess = (pTable IsNot Nothing)
                If isSuccess Then
                    SetSelectItems(sprSelectWard, pTable, 1)
                    pTable.Dispose()
                    pTable = Nothing
                    SaveSessionStr("S_LAST_WARD_FIND", strFind)
                End If
            End If

            CloseConnection(pConnection)
            pConnection = Nothing
            ' On failure the view does not switch; the error view opens only if a message exists.
            If isSuccess = False Then
                If strErrMsg.Length > 0 Then SetDBError(strErrMsg)
                Exit Sub
            End If
        End If
        If blnIsTown Then
            mtvInspection.ActiveViewIndex = CInt(enmViewIndex.SELECT_TOWN)
            Me.Header.Title = "町丁目選択"
        Else
            mtvInspection.ActiveViewIndex = CInt(enmViewIndex.SELECT_WARD)
            Me.Header.Title = "投票区選択"
        End If

    End Sub
    ''' <summary>
    ''' Returns to the main view without touching the boxes or the list.
    ''' </summary>
    Protected Sub btnSelectCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectCancelTown.Click, btnSelectCancelWard.Click
        mtvInspection.ActiveViewIndex = CInt(enmViewIndex.INSPECTION_MAIN)
        Me.Header.Title = GetMainViewTitle()
    End Sub
    ''' <summary>
    ''' Clears the town code and name, or the precinct code, and returns to the main view; the list
    ''' is cleared only if the box held text, so clearing an empty box keeps the results.
    ''' </summary>
    Protected Sub btnSelectClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectClearTown.Click, btnSelectClearWard.Click
        Dim strCurrentValue As String = Nothing

        If (sender.Equals(btnSelectClearTown)) Then
            strCurrentValue = txtTownCode.Text
        ElseIf (sender.Equals(btnSelectClearWard)) Then
            strCurrentValue = txtWardCode.Text
        Else
            Exit Sub
        End If
        If (sender.Equals(btnSelectClearTown)) Then
            txtTownCode.Text = String.Empty
            txtTownName.Text = String.Empty
        ElseIf (sender.Equals(btnSelectClearWard)) Then
            txtWardCode.Text = String.Empty
        End If
        If strCurrentValue.Length > 0 Then
            Me.ClearList()
            btnSearch.CssClass = cCssSearchActive
        End If
        mtvInspection.ActiveViewIndex = CInt(enmViewIndex.INSPECTION_MAIN)
        Me.Header.Title = GetMainViewTitle()
    End Sub
    ''' <summary>
    ''' Applies the picker's first selected cell. The cell must parse as an integer before its text
    ''' goes into the code box; for the town picker the cell to its right supplies the name,
    ''' matching the code and name column pairs DoSearch walks. A changed number clears the list.
    ''' </summary>
    Protected Sub btnSelectEnd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectDecisionTown.Click, btnSelectDecisionWard.Click
        Dim pSheet As FarPoint.Web.Spread.SheetView = Nothing
        Dim pInputCode As System.Web.UI.WebControls.TextBox = Nothing
        Dim pSubInput As System.Web.UI.WebControls.TextBox = Nothing

        If (sender.Equals(btnSelectDecisionTown)) Then
            pSheet = sprSelectTown.ActiveSheetView
            pInputCode = txtTownCode
            pSubInput = txtTownName
        ElseIf (sender.Equals(btnSelectDecisionWard)) Then
            pSheet = sprSelectWard.ActiveSheetView
            pInputCode = txtWardCode
        Else
            Exit Sub
        End If
        Dim intValueCurrent As Integer = Integer.MinValue
        Dim intValueToPick As Integer
        Dim dtfFormatGG As System.Globalization.DateTimeFormatInfo

        dtfFormatGG = GetFormatGG()
        TryIntegerParse(pInputCode.Text, dtfFormatGG, intValueCurrent)

        Dim flgSuccess As Boolean
        Dim pSelection As FarPoint.Web.Spread.Model.ISheetSelectionModel

        flgSuccess = False
        pSelection = pSheet.SelectionModel
        If pSelection.Count > 0 Then
            intValueToPick = Integer.MinValue
            If TryIntegerParse(pSheet.Cells(pSelection.Item(0).Row, pSelection.Item(0).Column).Text, dtfFormatGG, intValueToPick) Then
                pInputCode.Text = pSheet.Cells(pSelection.Item(0).Row, pSelection.Item(0).Column).Text
                flgSuccess = True
                If pSubInput IsNot Nothing Then pSubInput.Text = pSheet.Cells(pSelection.Item(0).Row, pSelection.Item(0).Column + 1).Text
                If intValueCurrent <> intValueToPick Then
                    Me.ClearList()
                    btnSearch.CssClass = cCssSearchActive
                End If
            End If
            ' The selected row becomes the active row even when its cell did not parse.
            pSheet.ActiveRow = pSelection.Item(0).Row
        End If

        mtvInspection.ActiveViewIndex = CInt(enmViewIndex.INSPECTION_MAIN)
        Me.Header.Title = GetMainViewTitle()

        ' After a valid precinct pick, book and page are emptied and the search runs at once, so
        ' results cover the whole new precinct.
        If IS_DIRECT_SEARCH_OF_WARD_BUTTON And sender.Equals(btnSelectDecisionWard) Then
            If flgSuccess Then
                txtBookNum.Text = String.Empty
                txtPageNum.Text = String.Empty
                DoSearch()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Any change to a criteria box clears the stale list and marks Search as pending.
    ''' </summary>
    Protected Sub txtCodeNum_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTownCode.TextChanged, txtWardCode.TextChanged, txtBookNum.TextChanged, txtPageNum.TextChanged
        Me.ClearList()
        btnSearch.CssClass = cCssSearchActive
    End Sub
#End Region
#Region "メソッド"
    ''' <summary>
    ''' Runs the list search from the boxes. Each filled criterion becomes an equality joined with
    ''' AND, and empty ones are left out, so all boxes empty give an empty filter. Town code quotes
    ''' are doubled; the number codes come from GetCodeValueSetting.
    ''' </summary>
    Private Sub DoSearch()
        ' Reset first, so the button stops showing a pending search even if the search then fails.
        btnSearch.CssClass = cCssSearchNormal

        Dim strSearchTownCode As String
        Dim strSearchNumberCodes() As String
        Dim strResultWhere As String
        Dim strErrMsg As String
        Dim nPage As Integer
        Dim strMessage As String

        strSearchTownCode = GetSearchTownCode()
        strSearchNumberCodes = GetSearchNumberCodes()

        strResultWhere = String.Empty
        If strSearchTownCode.Length > 0 Then
            strResultWhere = "d.[d_maticd] = '" & strSearchTownCode.Replace("'", "''") & "'"
        End If
        If strSearchNumberCodes(0).Length > 0 Then
            If strResultWhere.Length > 0 Then
                strResultWhere &= " AND "
            End If
            strResultWhere &= "d.[d_tou] = '" & strSearchNumberCodes(0) & "'"
        End If
        If strSearchNumberCodes(1).Length > 0 Then
            If strResultWhere.Length > 0 Then
                strResultWhere &= " AND "
            End If
            strResultWhere &= "d.[d_bo] = '" & strSearchNumberCodes(1) & "'"
        End If
        If strSearchNumberCodes(2).Length > 0 Then
            If strResultWhere.Length > 0 Then
                strResultWhere &= " AND "
            End If
            strResultWhere &= "d.[d_pj] = '" & strSearchNumberCodes(2) & "'"
        End If

        ' S_PAGE starts at 0 on first load and is passed to ShowList, then stored one higher after
        ' each search that returns neither an error nor a message; a negative value stops the
        ' search with a message.
        nPage = GetSessionInt("S_PAGE")
        If nPage < 0 Then
            hidMessage.Value = "表示済みページ数の情報が取得できません。"
        Else
            strMessage = String.Empty
            strErrMsg = ShowList(strResultWhere, False, False, nPage, New Integer(2) {}, Nothing, strMessage, "", "")
            If strErrMsg.Length > 0 Then
                SetDBError(strErrMsg)
            ElseIf strMessage.Length > 0 Then
                hidMessage.Value = strMessage
            Else
                Dim pSheet As FarPoint.Web.Spread.SheetView
                Dim pFindArg As String()

                SaveSessionInt("S_PAGE", nPage + 1)

                pSheet = sprList.ActiveSheetView
                ' Reads the tag of the list's first row. Tag items 2 to 4 are copied back into the
                ' precinct, book and page boxes.
                If pSheet.RowCount > 0 Then
                    pFindArg = CType(pSheet.Rows(0).Tag, String())
                    If pFindArg IsNot Nothing Then
                        txtWardCode.Text = pFindArg(2)
                        txtBookNum.Text = pFindArg(3)
                        txtPageNum.Text = pFindArg(4)
                    End If
                End If
                pSheet = Nothing
            End If
            ' Runs whether or not the list succeeded: a town code found in the picker restores the
            ' exact code and name in the boxes and selects that cell pair.
            If strSearchTownCode.Length > 0 Then
                Dim iCol As Integer
                Dim iRow As Integer
                Dim isFound As Boolean = False

                ' Town entries occupy code and name column pairs, hence Step 2, and a match
                ' selects both cells. The outer loop stops once a code matched.
                For iCol = 0 To sprSelectTown.ActiveSheetView.ColumnCount - 1 Step 2
                    For iRow = 0 To sprSelectTown.ActiveSheetView.RowCount - 1
                        If strSearchTownCode = sprSelectTown.ActiveSheetView.Cells(iRow, iCol).Text Then
                            txtTownCode.Text = sprSelectTown.ActiveSheetView.Cells(iRow, iCol).Text
                            txtTownName.Text = sprSelectTown.ActiveSheetView.Cells(iRow, iCol + 1).Text

                            With sprSelectTown.ActiveSheetView
                                .SelectionModel.ClearSelection()
                                .ActiveRow = iRow
                                .ActiveColumn = iCol
                                .SelectionModel.AddSelection(iRow, iCol, 1, 2)
                            End With
                            isFound = True
                            Exit For
                        End If
                    Next iRow
                    If isFound Then Exit For
                Next iCol

            End If
        End If

    End Sub
    ''' <summary>
    ''' Main view title, built from the base class's mEntryDayStringJP.
    ''' </summary>
    Private Function GetMainViewTitle() As String
        Return "抄本検索 " & MyBase.mEntryDayStringJP & "登録選挙人名簿"
    End Function
    ''' <summary>
    ''' Returns the precinct, book and page as formatted codes at indexes 0 to 2, with an empty code
    ''' where a box holds no usable number.
    ''' </summary>
    Private Overloads Function GetSearchNumberCodes() As String()
        Return GetSearchNumberCodes(GetSearchNumbers())
    End Function
    Private Overloads Function GetSearchNumberCodes(ByVal numNumbers As Integer()) As String()
        Dim strRet(2) As String

        For iIndex As Integer = 0 To strRet.Length - 1
            strRet(iIndex) = GetSearchNumberCode(iIndex, numNumbers(iIndex))
        Next
        Return strRet
    End Function
    Private Overloads Function GetSearchNumberCode(ByVal intIndex As Integer) As String
        Return GetSearchNumberCode(intIndex, GetSearchNumber(intIndex))
    End Function
    ''' <summary>
    ''' Precinct and book accept 0 and above, page only 1 and above; anything lower, including
    ''' Integer.MinValue, gives an empty code. So a page of 0 adds no page filter in DoSearch, while
    ''' a book of 0 is formatted with mPlaceNumBook.
    ''' </summary>
    Private Overloads Function GetSearchNumberCode(ByVal intIndex As Integer, ByVal numNumber As Integer) As String
        Dim strReturn As String = String.Empty

        Select Case intIndex
            Case 0
                If numNumber >= 0 Then
                    strReturn = GetCodeValueSetting(numNumber.ToString, mPlaceCodeWard)
                End If
            Case 1
                If numNumber >= 0 Then
                    strReturn = GetCodeValueSetting(numNumber.ToString, mPlaceNumBook)
                End If
            Case 2
                If numNumber >= 1 Then
                    strReturn = GetCodeValueSetting(numNumber.ToString, mPlaceNumPage)
                End If
        End Select
        Return strReturn
    End Function
    Private Overloads Function GetSearchNumber(ByVal intIndex As Integer) As Integer
        Dim dtfFormatGG As System.Globalization.DateTimeFormatInfo

        dtfFormatGG = GetFormatGG()
        Return Me.GetSearchNumber(intIndex, dtfFormatGG)
    End Function
    ''' <summary>
    ''' Index 0 reads the precinct box, 1 the book box and 2 the page box. The result starts as
    ''' Integer.MinValue, which callers treat as no number, and any other index returns it
    ''' unchanged.
    ''' </summary>
    Private Overloads Function GetSearchNumber(ByVal intIndex As Integer, ByRef dtfFormatGG As System.Globalization.DateTimeFormatInfo) As Integer

        Dim numReturn As Integer = Integer.MinValue
        Dim pInputTarget As System.Web.UI.WebControls.TextBox
        Dim strInputValue As String

        Select Case intIndex
            Case 2
                pInputTarget = txtPageNum
                strInputValue = pInputTarget.Text
                TryIntegerParse(strInputValue, dtfFormatGG, numReturn)
                pInputTarget.Text = strInputValue
            Case 1
                pInputTarget = txtBookNum
                strInputValue = pInputTarget.Text
                TryIntegerParse(strInputValue, dtfFormatGG, numReturn)
                pInputTarget.Text = strInputValue
            Case 0
                pInputTarget = txtWardCode
                strInputValue = pInputTarget.Text
                TryIntegerParse(strInputValue, dtfFormatGG, numReturn)
                pInputTarget.Text = strInputValue
        End Select
        Return numReturn
    End Function
    ''' <summary>
    ''' Reads all three boxes with one format object, at index 0 precinct, 1 book and 2 page.
    ''' </summary>
    Private Function GetSearchNumbers() As Integer()
        Dim dtfFormatGG As System.Globalization.DateTimeFormatInfo
        Dim numReturns(2) As Integer

        dtfFormatGG = GetFormatGG()
        For iIndex As Integer = 0 To numReturns.Length - 1
            numReturns(iIndex) = GetSearchNumber(iIndex, dtfFormatGG)
        Next

        Return numReturns
    End Function
    ''' <summary>
    ''' Trimmed town code, converted from full width to half width by StrConv Narrow and then
    ''' formatted with mPlaceCodeTown; an empty box stays empty.
    ''' </summary>
    Private Function GetSearchTownCode() As String
        Dim strCodeTown As String = txtTownCode.Text.Trim
        If strCodeTown.Length > 0 Then
            strCodeTown = StrConv(strCodeTown, VbStrConv.Narrow)
            strCodeTown = GetCodeValueSetting(strCodeTown, mPlaceCodeTown)
        End If
        Return strCodeTown
    End Function
    ''' <summary>
    ''' Fills the hint label above the number panel with the values that exist for book or page. A
    ''' missing precinct, or for pages a missing book, shows a request in attention style and
    ''' returns empty, so no error view opens. An unchanged filter reuses the stored hint; otherwise
    ''' distinct values are queried and compressed into ranges. Returns a database error message or
    ''' empty.
    ''' </summary>
    Private Function SetInputNumberAreaMessage(ByVal bolIsChange As Boolean, ByVal bolIsBook As Boolean, ByVal strTown As String, ByVal strWard As String, ByVal strBook As String) As String

        Dim strSessionKey As String
        Dim strMessage As String

        If bolIsBook Then
            strSessionKey = "S_NUM_AREA_MESSAGE_BOOK"
        Else
            strSessionKey = "S_NUM_AREA_MESSAGE_PAGE"
        End If

        strMessage = String.Empty
        If strWard.Length < 1 Then
            strMessage = btnSelectWard.Text.Trim & "に0以上の値を<br />入力してください。"
        ElseIf bolIsBook = False And strBook.Length < 1 Then
            strMessage = btnBook.Text.Trim & "に0以上の値を<br />入力してください。"
        End If
        If strMessage.Length > 0 Then
            lblInputNumArea.Text = strMessage
            lblInputNumArea.CssClass = cCssNumAreaAttention
            Return String.Empty
        Else
            lblInputNumArea.CssClass = cCssNumAreaNormal
        End If

        ' Reuse path: the hint saved by the last query under this key.
        If bolIsChange = False Then
            lblInputNumArea.Text = GetSessionStr(strSessionKey)
            Return String.Empty
        End If

        Dim pConnection As SqlConnection
        Dim strErrMsg As String
        Dim isSuccess As Boolean

        pConnection = CreateConnection(mEntryCount)
        strErrMsg = OpenConnection(pConnection)
        isSuccess = (strErrMsg.Length = 0)

        Dim pTable As DataTable = Nothing

        If isSuccess Then
            Dim strCode As String
            Dim strSql As String

            ' The value is cast to Integer and the >-1 condition drops negative values; the
            ' ascending ORDER BY is what the range building below depends on.
            If bolIsBook Then
                strCode = "CAST(d.[d_bo] AS Integer)"
            Else
                strCode = "CAST(d.[d_pj] AS Integer)"
            End If
            strSql = "SELECT " & strCode & "AS[Value] FROM E_ELNOLIO d "
            strSql &= GetAreaSqlWhere()

            If strTown.Length > 0 Then strSql &= " AND d.[d_maticd]='" & strTown.Replace("'", "''") & "'"
            If strWard.Length > 0 Then strSql &= " AND d.[d_tou]='" & strWard & "'"
            If strBook.Length > 0 Then strSql &= " AND d.[d_bo]='" & strBook & "'"
            strSql &= " AND " & strCode & ">-1"

            strSql &= " GROUP BY " & strCode
            strSql &= " ORDER BY " & strCode & "ASC;"

            pTable = GetTable(strSql, pConnection, strErrMsg)
            isSuccess = (pTable IsNot Nothing)
        End If

        If isSuccess Then
            Dim intFrom As Integer = Integer.MinValue
            Dim intTo As Integer = Integer.MinValue
            Dim intValue As Integer = Integer.MinValue
            Dim intRowStart As Integer = Integer.MinValue

            ' Collapses consecutive values into ranges. A value more than one above the previous
            ' starts a new entry, first closing the prior run with ～ and its last value if that
            ' run held several rows; the final row closes an open run. Trace 1,2,3,5,7,8: 1
            ' starts, 2 and 3 continue, 5 closes 1～3 and starts, 7 starts without closing since 5
            ' stood alone, 8 is last and closes, giving 1～3，5，7～8.
            For idxRow As Integer = 0 To pTable.Rows.Count - 1
                intValue = DirectCast(pTable.Rows(idxRow).Item("Value"), Integer)
                ' intFrom begins at Integer.MinValue and MinValue + 1 does not overflow, so the
                ' first row, never below 0, always starts an entry.
                If intValue > intFrom + 1 Then
                    ' intRowStart is negative until the first entry; a distance of exactly one row
                    ' means the run held a single value and needs no ～.
                    If intRowStart >= 0 AndAlso (idxRow - intRowStart > 1) Then
                        strMessage &= "～" & intFrom.ToString
                    End If
                    If strMessage.Length > 0 Then
                        strMessage = strMessage & "，"
                    End If
                    strMessage = strMessage & intValue.ToString
                    intRowStart = idxRow
                ElseIf idxRow = pTable.Rows.Count - 1 Then
                    strMessage &= "～" & intValue.ToString
                End If
                intFrom = intValue
            Next
            ' With no value at all a fixed message replaces the range list.
            If strMessage.Length > 0 Then
                If bolIsBook Then
                    lblInputNumArea.Text = strMessage & btnBook.Text.Trim & "まで"
                Else
                    lblInputNumArea.Text = strMessage & btnPage.Text.Trim & "まで"
                End If
            Else
                lblInputNumArea.Text = "空欄のみ有効"
            End If

            ' Stored under the book or page key so the reuse path can show it next time.
            SaveSessionStr(strSessionKey, lblInputNumArea.Text)

            pTable.Dispose()
            pTable = Nothing
        End If

        CloseConnection(pConnection)
        pConnection = Nothing

        If isSuccess Then
            Return String.Empty
        Else
            Return strErrMsg
        End If

    End Function
    ''' <summary>
    ''' Counts the area's rows that pass the list state filter and writes the count into the label;
    ''' the returned text is whatever GetTable left in strErrMsg. When the table is Nothing the
    ''' label keeps its old text.
    ''' </summary>
    Private Function ShowAreaDataCount(ByRef pConnection As SqlConnection, ByRef pFlagShow() As Integer) As String
        Dim strSql As String
        Dim isSuccess As Boolean
        Dim strErrMsg As String
        Dim strWhere As String
        Dim pTable As DataTable

        strSql = "SELECT COUNT(*)AS [件数] FROM E_ELNOLIO d"

        isSuccess = False

        strSql &= GetAreaSqlWhere()

        strWhere = GetListStateWhereSql(pFlagShow)
        If strWhere.Length > 0 Then
            strSql &= " AND " & strWhere
        End If

        strSql &= ";"

        strErrMsg = Nothing
        pTable = GetTable(strSql, pConnection, strErrMsg)

        If pTable IsNot Nothing Then
            Dim intReadCount As Integer = 0
            ' An empty result table leaves the count at 0.
            If pTable.Rows.Count > 0 Then
                intReadCount = CInt(pTable.Rows(0).Item("件数"))
            End If
            pTable.Clear()
            pTable.Dispose()
            pTable = Nothing

            ' The #,0 format adds thousands separators, e.g. 12345 shows as 12,345, and
            ' InvariantCulture keeps that separator a comma whatever the server culture.
            ltrAreaDataCount.Text = intReadCount.ToString("#,0", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return strErrMsg
    End Function
#End Region
End Class
