Imports System.Data.SqlClient

''' <summary>
''' Base of the list pages: the settings of web.config, the database access, the list (mList) with
''' its pager, the select sheets, the session values and the input helpers.
''' </summary>
Public Class clsListPage
    Inherits System.Web.UI.Page

#Region "定数・列挙"
    Protected Enum enmSpreadLayout As Integer
        LIST = 0
    End Enum

    ''' <summary>Rows of one list page.</summary>
    Private Const cListPageRows As Integer = 10
    ''' <summary>Items in one row of a select sheet.</summary>
    Private Const cSelectItemsPerRow As Integer = 4
#End Region

#Region "フィールド"
    ' Set by the page's Page_Init.
    Protected mMultiView As MultiView
    Protected mDBErrorIndex As Integer
    Protected mDBErrorMsg As Label
    Protected mList As FarPoint.Web.Spread.FpSpread
    Protected mListBase As Panel
    Protected mPagerBase As Panel
    Protected mPagerPrev As Button
    Protected mPagerNext As Button
    Protected mResetScroll As HiddenField

    ' Set from web.config before the page's Init.
    Protected mEntryCount As Integer
    Protected mEntryDayStringJP As String
    Protected mPlaceCodeTown As Integer
    Protected mPlaceCodeWard As Integer
    Protected mPlaceNumBook As Integer
    Protected mPlaceNumPage As Integer
#End Region

    Private Sub Page_PreInit(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreInit
        Dim pSettings As Specialized.NameValueCollection = ConfigurationManager.AppSettings

        mEntryCount = CInt(pSettings("EntryCount"))
        mEntryDayStringJP = Date.Parse(pSettings("EntryDay"), Globalization.CultureInfo.InvariantCulture).ToString("ggy年M月d日", GetFormatGG())
        mPlaceCodeTown = CInt(pSettings("PlaceCodeTown"))
        mPlaceCodeWard = CInt(pSettings("PlaceCodeWard"))
        mPlaceNumBook = CInt(pSettings("PlaceNumBook"))
        mPlaceNumPage = CInt(pSettings("PlaceNumPage"))
    End Sub

#Region "データベース"
    ''' <summary>A connection to the common database.</summary>
    Protected Function CreateConnection() As SqlConnection
        Return New SqlConnection(ConfigurationManager.ConnectionStrings("Common").ConnectionString)
    End Function
    ''' <summary>A connection to the database of the registration entryCount.</summary>
    Protected Function CreateConnection(ByVal intEntryCount As Integer) As SqlConnection
        Dim pBuilder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Common").ConnectionString)

        pBuilder.InitialCatalog = GetEntryDBName(intEntryCount)
        Return New SqlConnection(pBuilder.ConnectionString)
    End Function
    Private Function GetEntryDBName(ByVal intEntryCount As Integer) As String
        Return "ENTRY" & intEntryCount.ToString
    End Function
    ''' <summary>Opens the connection; the error text, or empty.</summary>
    Protected Function OpenConnection(ByVal pConnection As SqlConnection) As String
        Try
            pConnection.Open()
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Protected Sub CloseConnection(ByVal pConnection As SqlConnection)
        If pConnection IsNot Nothing Then pConnection.Dispose()
    End Sub
    ''' <summary>Switches an open connection to the registration's database; the error text, or empty.</summary>
    Protected Function ChangeUseDB(ByVal intEntryCount As Integer, ByVal pConnection As SqlConnection) As String
        Try
            pConnection.ChangeDatabase(GetEntryDBName(intEntryCount))
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>The rows that strSql selects; Nothing on error, with strErrMsg set (else emptied).</summary>
    Protected Function GetTable(ByVal strSql As String, ByVal pConnection As SqlConnection, ByRef strErrMsg As String, ByVal ParamArray pParameters() As SqlParameter) As DataTable
        Dim pTable As New DataTable

        Try
            Using pCommand As New SqlCommand(strSql, pConnection)
                pCommand.Parameters.AddRange(pParameters)
                Using pAdapter As New SqlDataAdapter(pCommand)
                    pAdapter.Fill(pTable)
                End Using
            End Using
            strErrMsg = String.Empty
            Return pTable
        Catch ex As Exception
            strErrMsg = ex.Message
            pTable.Dispose()
            Return Nothing
        End Try
    End Function
#End Region

#Region "設定"
    ''' <summary>Lays out mList's columns (caption, width, field) from the common database.</summary>
    Protected Function SetListLayout(ByVal pConnection As SqlConnection, ByVal enmLayout As enmSpreadLayout) As String
        Dim strErrMsg As String = String.Empty
        Dim pTable As DataTable
        Dim strFields() As String

        pTable = GetTable("SELECT [caption], [field_name], [width] FROM M_LIST_LAYOUT WHERE [layout_id] = @layout ORDER BY [col_no];",
                          pConnection, strErrMsg, New SqlParameter("@layout", CInt(enmLayout)))
        If pTable IsNot Nothing Then
            ReDim strFields(pTable.Rows.Count - 1)
            With mList.ActiveSheetView
                .ColumnCount = pTable.Rows.Count
                For iCol As Integer = 0 To pTable.Rows.Count - 1
                    .Columns(iCol).Label = CStr(pTable.Rows(iCol).Item("caption"))
                    .Columns(iCol).Width = CInt(pTable.Rows(iCol).Item("width"))
                    strFields(iCol) = CStr(pTable.Rows(iCol).Item("field_name"))
                Next
            End With
            ViewState("LIST_FIELDS") = strFields
            pTable.Dispose()
        End If
        Return strErrMsg
    End Function
    ''' <summary>The show flags: item n is 1 when records in state n are listed and counted; Nothing on error.</summary>
    Protected Function GetFlagShow(ByVal pConnection As SqlConnection, ByRef strErrMsg As String) As Integer()
        Dim pTable As DataTable = GetTable("SELECT [show] FROM M_SHOW_FLAG ORDER BY [state];", pConnection, strErrMsg)

        If pTable Is Nothing Then Return Nothing
        Return pTable.Rows.Cast(Of DataRow).Select(Function(pRow) CInt(pRow.Item("show"))).ToArray()
    End Function
    ''' <summary>
    ''' The show flags, and the key settings in intUseNumberBook and intUseTownCode (1 = the input
    ''' may be used). A key without a row takes intNotSetValue; Integer.MinValue keeps the caller's.
    ''' </summary>
    Protected Function GetFlagShowAndUseKey(ByVal pConnection As SqlConnection, ByRef strErrMsg As String, ByRef intUseNumberBook As Integer, ByRef intUseTownCode As Integer, ByVal intNotSetValue As Integer) As Integer()
        Dim pFlagShow() As Integer = GetFlagShow(pConnection, strErrMsg)
        Dim pTable As DataTable

        If pFlagShow Is Nothing Then Return Nothing
        pTable = GetTable("SELECT [key_name], [value] FROM M_KEY_SETTING;", pConnection, strErrMsg)
        If pTable Is Nothing Then Return Nothing
        If intNotSetValue <> Integer.MinValue Then
            intUseNumberBook = intNotSetValue
            intUseTownCode = intNotSetValue
        End If
        For Each pRow As DataRow In pTable.Rows
            Select Case CStr(pRow.Item("key_name"))
                Case "USE_NUMBER_BOOK"
                    intUseNumberBook = CInt(pRow.Item("value"))
                Case "USE_TOWN_CODE"
                    intUseTownCode = CInt(pRow.Item("value"))
            End Select
        Next
        pTable.Dispose()
        Return pFlagShow
    End Function
    ''' <summary>The condition on d that the show flags give; empty when every state is shown.</summary>
    Protected Function GetListStateWhereSql(ByVal pFlagShow() As Integer) As String
        Dim strStates As String = "-1"

        If pFlagShow.All(Function(intFlag) intFlag = 1) Then Return String.Empty
        For iState As Integer = 0 To pFlagShow.Length - 1
            If pFlagShow(iState) = 1 Then strStates &= "," & iState.ToString
        Next
        Return "d.[d_state] IN (" & strStates & ")"
    End Function
    ''' <summary>The area this page may show: the records of the towns in E_MATI.</summary>
    Protected Function GetAreaSqlWhere() As String
        Return " WHERE d.[d_maticd] IN (SELECT m.[d_maticd] FROM E_MATI m)"
    End Function
#End Region

#Region "選択"
    ''' <summary>
    ''' intKind 0: the towns (code, name) that have records in precinct strFilter; 1: the precincts
    ''' of town strFilter. An empty filter gives all.
    ''' </summary>
    Protected Function GetTableArea(ByVal pConnection As SqlConnection, ByVal intKind As Integer, ByRef strErrMsg As String, ByVal strFilter As String) As DataTable
        Dim strSql As String

        If intKind = 0 Then
            strSql = "SELECT m.[d_maticd], m.[d_matinm] FROM E_MATI m WHERE @filter = ''" &
                     " OR m.[d_maticd] IN (SELECT d.[d_maticd] FROM E_ELNOLIO d WHERE d.[d_tou] = @filter) ORDER BY m.[d_maticd];"
        Else
            strSql = "SELECT DISTINCT d.[d_tou] FROM E_ELNOLIO d" & GetAreaSqlWhere() &
                     " AND (@filter = '' OR d.[d_maticd] = @filter) ORDER BY d.[d_tou];"
        End If
        Return GetTable(strSql, pConnection, strErrMsg, New SqlParameter("@filter", strFilter))
    End Function
    ''' <summary>Fills a select sheet: towns as code / name column pairs, precincts as codes.</summary>
    Protected Sub SetSelectItems(ByVal pSpread As FarPoint.Web.Spread.FpSpread, ByVal pTable As DataTable, ByVal intKind As Integer)
        Dim intItemColumns As Integer = If(intKind = 0, 2, 1)

        With pSpread.ActiveSheetView
            .SelectionModel.ClearSelection()
            .RowCount = 0
            .ColumnCount = cSelectItemsPerRow * intItemColumns
            .RowCount = (pTable.Rows.Count + cSelectItemsPerRow - 1) \ cSelectItemsPerRow
            For iItem As Integer = 0 To pTable.Rows.Count - 1
                For iColumn As Integer = 0 To intItemColumns - 1
                    .Cells(iItem \ cSelectItemsPerRow, (iItem Mod cSelectItemsPerRow) * intItemColumns + iColumn).Text = CStr(pTable.Rows(iItem).Item(iColumn))
                Next
            Next
        End With
    End Sub
#End Region

#Region "一覧"
    ''' <summary>
    ''' Shows one page of the E_ELNOLIO records under the area, the show flags and strWhere: the
    ''' first page, or the one before / after the shown one. Returns the error text; a message for
    ''' the user (no data, no page before / after) goes to strMessage, empty message arguments
    ''' taking the default texts. pFlagShow Nothing reads the flags from the common database.
    ''' numPageInfo gets the page shown, the page count and the record count. intShownCount goes to
    ''' mResetScroll, which tells the browser to scroll the new list to its top.
    ''' </summary>
    Protected Function ShowList(ByVal strWhere As String, ByVal blnIsPrevPage As Boolean, ByVal blnIsNextPage As Boolean, ByVal intShownCount As Integer, ByVal numPageInfo() As Integer, ByVal pFlagShow() As Integer, ByRef strMessage As String, ByVal strNoDataMessage As String, ByVal strEndPageMessage As String) As String
        Dim intPage As Integer = 0
        Dim strFields() As String = CType(ViewState("LIST_FIELDS"), String())
        Dim pConnection As SqlConnection
        Dim strErrMsg As String
        Dim pTable As DataTable = Nothing

        If strNoDataMessage.Length = 0 Then strNoDataMessage = "該当する情報は存在しません。"
        If strEndPageMessage.Length = 0 Then strEndPageMessage = If(blnIsPrevPage, "前のページは存在しません。", "次のページは存在しません。")
        If blnIsPrevPage Then intPage = CInt(ViewState("LIST_PAGE")) - 1
        If blnIsNextPage Then intPage = CInt(ViewState("LIST_PAGE")) + 1
        If intPage < 0 Then
            strMessage = strEndPageMessage
            Return String.Empty
        End If

        pConnection = CreateConnection()
        strErrMsg = OpenConnection(pConnection)
        If strErrMsg.Length = 0 AndAlso pFlagShow Is Nothing Then
            pFlagShow = GetFlagShow(pConnection, strErrMsg)
        End If
        If strErrMsg.Length = 0 Then strErrMsg = ChangeUseDB(mEntryCount, pConnection)
        If strErrMsg.Length = 0 Then
            Dim strSql As String = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY d.[d_tou], d.[d_bo], d.[d_pj], d.[d_gyo]) AS [ROW_NO]," &
                " COUNT(*) OVER () AS [ROW_ALL], d.[d_maticd], d.[d_tou], d.[d_bo], d.[d_pj]"
            Dim strState As String = GetListStateWhereSql(pFlagShow)

            For iCol As Integer = 0 To strFields.Length - 1
                strSql &= ", d.[" & strFields(iCol) & "] AS [F" & iCol.ToString & "]"
            Next
            strSql &= " FROM E_ELNOLIO d" & GetAreaSqlWhere()
            If strState.Length > 0 Then strSql &= " AND " & strState
            If strWhere.Length > 0 Then strSql &= " AND (" & strWhere & ")"
            strSql &= ") t WHERE t.[ROW_NO] BETWEEN @first AND @last ORDER BY t.[ROW_NO];"
            pTable = GetTable(strSql, pConnection, strErrMsg, New SqlParameter("@first", intPage * cListPageRows + 1), New SqlParameter("@last", (intPage + 1) * cListPageRows))
        End If
        CloseConnection(pConnection)
        If pTable Is Nothing Then Return strErrMsg

        If pTable.Rows.Count = 0 Then
            If intPage = 0 Then
                ClearList()
                strMessage = strNoDataMessage
            Else
                strMessage = strEndPageMessage
            End If
            Return String.Empty
        End If

        Dim intRowAll As Integer = CInt(pTable.Rows(0).Item("ROW_ALL"))
        With mList.ActiveSheetView
            .SelectionModel.ClearSelection()
            .RowCount = 0
            .RowCount = pTable.Rows.Count
            For iRow As Integer = 0 To pTable.Rows.Count - 1
                Dim pRow As DataRow = pTable.Rows(iRow)
                For iCol As Integer = 0 To strFields.Length - 1
                    .Cells(iRow, iCol).Text = Convert.ToString(pRow.Item("F" & iCol.ToString))
                Next
                .Rows(iRow).Tag = New String() {Convert.ToString(pRow.Item("ROW_NO")), CStr(pRow.Item("d_maticd")), CStr(pRow.Item("d_tou")), CStr(pRow.Item("d_bo")), CStr(pRow.Item("d_pj"))}
            Next
        End With
        pTable.Dispose()
        If numPageInfo IsNot Nothing Then
            numPageInfo(0) = intPage
            numPageInfo(1) = (intRowAll + cListPageRows - 1) \ cListPageRows
            numPageInfo(2) = intRowAll
        End If
        mPagerBase.Visible = (intRowAll > cListPageRows)
        ViewState("LIST_WHERE") = strWhere
        ViewState("LIST_PAGE") = intPage
        mResetScroll.Value = intShownCount.ToString
        Return String.Empty
    End Function
    ''' <summary>Shows the page before (mPagerPrev) or after (mPagerNext) the shown one.</summary>
    Protected Function ActionListPageButton(ByVal sender As Object, ByRef strMessage As String, ByVal strEndPageMessage As String) As String
        Return ShowList(CStr(ViewState("LIST_WHERE")), sender Is mPagerPrev, sender Is mPagerNext, CInt(ViewState("LIST_PAGE")),
                        New Integer(2) {}, Nothing, strMessage, String.Empty, strEndPageMessage)
    End Function
    ''' <summary>Empties the list and hides its pager.</summary>
    Protected Sub ClearList()
        mList.ActiveSheetView.SelectionModel.ClearSelection()
        mList.ActiveSheetView.RowCount = 0
        mPagerBase.Visible = False
        ViewState.Remove("LIST_WHERE")
        ViewState.Remove("LIST_PAGE")
    End Sub
    ''' <summary>Shows strErrMsg in the error view.</summary>
    Protected Sub SetDBError(ByVal strErrMsg As String)
        mDBErrorMsg.Text = strErrMsg
        mMultiView.ActiveViewIndex = mDBErrorIndex
    End Sub
    ''' <summary>
    ''' Disables (or enables again) the controls of pParent while the number panel is open. A panel
    ''' with a default button is such a dialog, and its own controls stay usable.
    ''' </summary>
    Protected Sub ChangeControlsEnabled(ByVal pParent As Control, ByVal blnEnabled As Boolean)
        For Each pControl As Control In pParent.Controls
            If TypeOf pControl Is Panel AndAlso CType(pControl, Panel).DefaultButton.Length > 0 Then Continue For
            If TypeOf pControl Is WebControl Then
                CType(pControl, WebControl).Enabled = blnEnabled
            ElseIf TypeOf pControl Is HtmlControls.HtmlControl Then
                CType(pControl, HtmlControls.HtmlControl).Disabled = Not blnEnabled
            End If
            ChangeControlsEnabled(pControl, blnEnabled)
        Next
    End Sub
#End Region

#Region "セッション・入力"
    Protected Sub LoginSetOut()
        FormsAuthentication.SignOut()
    End Sub
    Protected Function GetSessionStr(ByVal strKey As String) As String
        Return If(CStr(Session(strKey)), String.Empty)
    End Function
    Protected Sub SaveSessionStr(ByVal strKey As String, ByVal strValue As String)
        Session(strKey) = strValue
    End Sub
    ''' <summary>The session's number under strKey; -1 when there is none.</summary>
    Protected Function GetSessionInt(ByVal strKey As String) As Integer
        If Session(strKey) Is Nothing Then Return -1
        Return CInt(Session(strKey))
    End Function
    Protected Sub SaveSessionInt(ByVal strKey As String, ByVal intValue As Integer)
        Session(strKey) = intValue
    End Sub
    ''' <summary>Parses strText into intValue; intValue stays as it was when strText is not a number.</summary>
    Protected Function TryIntegerParse(ByVal strText As String, ByRef intValue As Integer) As Boolean
        Return TryIntegerParse(strText, GetFormatGG(), intValue)
    End Function
    Protected Function TryIntegerParse(ByVal strText As String, ByVal dtfFormat As Globalization.DateTimeFormatInfo, ByRef intValue As Integer) As Boolean
        Dim intParsed As Integer

        If Integer.TryParse(strText, Globalization.NumberStyles.Integer, dtfFormat, intParsed) = False Then Return False
        intValue = intParsed
        Return True
    End Function
    ''' <summary>Japanese culture on the Japanese calendar, for the era ("gg").</summary>
    Protected Function GetFormatGG() As Globalization.DateTimeFormatInfo
        Dim pCulture As New Globalization.CultureInfo("ja-JP")

        pCulture.DateTimeFormat.Calendar = New Globalization.JapaneseCalendar
        Return pCulture.DateTimeFormat
    End Function
    ''' <summary>The code as stored: zero-padded to intPlaces digits.</summary>
    Protected Function GetCodeValueSetting(ByVal strValue As String, ByVal intPlaces As Integer) As String
        Return strValue.PadLeft(intPlaces, "0"c)
    End Function
#End Region
End Class
