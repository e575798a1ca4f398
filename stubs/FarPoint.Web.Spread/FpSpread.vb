' Stand-in for the commercial FarPoint.Web.Spread grid control, which no registry serves. It holds
' only the members that the page and its base class call: one sheet of text cells with column
' captions and widths, row tags, an active cell and a selection. It renders the sheet as an HTML
' table, keeps it over postbacks in the view state, and posts back the cell that the user clicks
' as the selection (a hidden field that the script fpSpreadSelect sets in the browser).
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace FarPoint.Web.Spread
    Public Class FpSpread
        Inherits WebControl
        Implements IPostBackDataHandler

        Private Const cScript As String = "function fpSpreadSelect(id, r, c) {" &
            " var t = document.getElementById(id + '_t'); if (r < 0 || r >= t.rows.length - 1) return;" &
            " document.getElementById(id + '_sel').value = r + ',' + c + ',1,1';" &
            " for (var i = 1; i < t.rows.length; i++) for (var j = 0; j < t.rows[i].cells.length; j++)" &
            " t.rows[i].cells[j].className = (i == r + 1 && j == c) ? 'fpSel' : ''; }"

        Public ReadOnly Property ActiveSheetView As New SheetView
        ''' <summary>Kept for the page; the stand-in has no clipboard.</summary>
        Public Property UseClipboard As Boolean
        ''' <summary>Kept for the page; the stand-in always renders CSS classes (fpSpread, fpSel).</summary>
        Public Property RenderCSSClass As Boolean

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), ActiveSheetView.SaveState())
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim state = CType(savedState, Pair)
            MyBase.LoadViewState(state.First)
            ActiveSheetView.LoadState(CType(state.Second, Object()))
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.RegisterClientScriptBlock(GetType(FpSpread), "select", cScript, True)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim sheet = ActiveSheetView
            Dim selection As String = String.Empty
            If sheet.SelectionModel.Count > 0 Then
                With sheet.SelectionModel.Item(0)
                    selection = String.Join(",", .Row, .Column, .RowCount, .ColumnCount)
                End With
            End If
            writer.Write("<div id=""{0}"" class=""fpSpread {1}""><input type=""hidden"" id=""{0}_sel"" name=""{2}"" value=""{3}"" /><table id=""{0}_t""><tr>",
                         ClientID, CssClass, UniqueID, selection)
            For c = 0 To sheet.ColumnCount - 1
                writer.Write("<th{0}>{1}</th>", If(sheet.Columns(c).Width > 0, " style=""width:" & sheet.Columns(c).Width & "px""", ""), HttpUtility.HtmlEncode(sheet.Columns(c).Label))
            Next
            writer.Write("</tr>")
            For r = 0 To sheet.RowCount - 1
                writer.Write("<tr>")
                For c = 0 To sheet.ColumnCount - 1
                    writer.Write("<td{0} onclick=""fpSpreadSelect('{1}',{2},{3})"">{4}</td>", If(sheet.IsSelected(r, c), " class=""fpSel""", ""),
                                 ClientID, r, c, HttpUtility.HtmlEncode(sheet.Cells(r, c).Text))
                Next
                writer.Write("</tr>")
            Next
            writer.Write("</table></div>")
        End Sub

        ''' <summary>Takes the posted "row,column,rowCount,columnCount" as the selection.</summary>
        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim values = postCollection(postDataKey).Split(","c)
            ActiveSheetView.SelectionModel.ClearSelection()
            If values.Length = 4 Then
                ActiveSheetView.SelectionModel.AddSelection(CInt(values(0)), CInt(values(1)), CInt(values(2)), CInt(values(3)))
            End If
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    Public Class SheetView
        Private ReadOnly mRows As New List(Of Row)
        Private ReadOnly mColumns As New List(Of Column)

        ''' <summary>
        ''' ActiveRow and ActiveColumn only hold what the page sets and keep it over postbacks. A
        ''' click in the browser changes only the posted selection, whereas in FarPoint Spread the
        ''' clicked cell also becomes the active one.
        ''' </summary>
        Public Property ActiveRow As Integer
        Public Property ActiveColumn As Integer
        Public ReadOnly Property SelectionModel As Model.ISheetSelectionModel = New Model.SheetSelectionModel

        Public Property RowCount As Integer
            Get
                Return mRows.Count
            End Get
            Set(value As Integer)
                If value < mRows.Count Then mRows.RemoveRange(value, mRows.Count - value)
                While mRows.Count < value
                    mRows.Add(New Row With {.Texts = New String(mColumns.Count - 1) {}})
                End While
            End Set
        End Property

        Public Property ColumnCount As Integer
            Get
                Return mColumns.Count
            End Get
            Set(value As Integer)
                If value < mColumns.Count Then mColumns.RemoveRange(value, mColumns.Count - value)
                While mColumns.Count < value
                    mColumns.Add(New Column)
                End While
                For Each r In mRows
                    ReDim Preserve r.Texts(value - 1)
                Next
            End Set
        End Property

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                Return New Cell(mRows(row).Texts, column)
            End Get
        End Property

        Public ReadOnly Property Rows(row As Integer) As Row
            Get
                Return mRows(row)
            End Get
        End Property

        Public ReadOnly Property Columns(column As Integer) As Column
            Get
                Return mColumns(column)
            End Get
        End Property

        Friend Function IsSelected(row As Integer, column As Integer) As Boolean
            For i = 0 To SelectionModel.Count - 1
                With SelectionModel.Item(i)
                    If row >= .Row AndAlso row < .Row + .RowCount AndAlso column >= .Column AndAlso column < .Column + .ColumnCount Then Return True
                End With
            Next
            Return False
        End Function

        Friend Function SaveState() As Object()
            Dim selections As New List(Of Integer)
            For i = 0 To SelectionModel.Count - 1
                With SelectionModel.Item(i)
                    selections.AddRange({ .Row, .Column, .RowCount, .ColumnCount})
                End With
            Next
            Return New Object() {mColumns.Select(Function(c) c.Label).ToArray(), mColumns.Select(Function(c) c.Width).ToArray(),
                mRows.Select(Function(r) r.Texts).ToArray(), mRows.Select(Function(r) r.Tag).ToArray(), ActiveRow, ActiveColumn, selections.ToArray()}
        End Function

        Friend Sub LoadState(state As Object())
            Dim labels = CType(state(0), String())
            Dim widths = CType(state(1), Integer())
            Dim texts = CType(state(2), String()())
            Dim tags = CType(state(3), Object())
            ColumnCount = labels.Length
            For c = 0 To labels.Length - 1
                mColumns(c).Label = labels(c)
                mColumns(c).Width = widths(c)
            Next
            RowCount = texts.Length
            For r = 0 To texts.Length - 1
                mRows(r).Texts = texts(r)
                mRows(r).Tag = tags(r)
            Next
            ActiveRow = CInt(state(4))
            ActiveColumn = CInt(state(5))
            Dim selections = CType(state(6), Integer())
            SelectionModel.ClearSelection()
            For i = 0 To selections.Length - 1 Step 4
                SelectionModel.AddSelection(selections(i), selections(i + 1), selections(i + 2), selections(i + 3))
            Next
        End Sub
    End Class

    Public Class Column
        Public Property Label As String = String.Empty
        Public Property Width As Integer
    End Class

    Public Class Row
        Public Property Tag As Object
        Friend Texts As String()
    End Class

    Public Class Cell
        Private ReadOnly mTexts As String()
        Private ReadOnly mColumn As Integer

        Friend Sub New(texts As String(), column As Integer)
            mTexts = texts
            mColumn = column
        End Sub

        Public Property Text As String
            Get
                Return If(mTexts(mColumn), String.Empty)
            End Get
            Set(value As String)
                mTexts(mColumn) = value
            End Set
        End Property
    End Class
End Namespace

Namespace FarPoint.Web.Spread.Model
    Public Interface ISheetSelectionModel
        ReadOnly Property Count As Integer
        ReadOnly Property Item(index As Integer) As CellRange
        Sub ClearSelection()
        Sub AddSelection(row As Integer, column As Integer, rowCount As Integer, columnCount As Integer)
    End Interface

    Public Class CellRange
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Public ReadOnly Property RowCount As Integer
        Public ReadOnly Property ColumnCount As Integer

        Public Sub New(row As Integer, column As Integer, rowCount As Integer, columnCount As Integer)
            Me.Row = row
            Me.Column = column
            Me.RowCount = rowCount
            Me.ColumnCount = columnCount
        End Sub
    End Class

    Friend Class SheetSelectionModel
        Implements ISheetSelectionModel
        Private ReadOnly mRanges As New List(Of CellRange)

        Public ReadOnly Property Count As Integer Implements ISheetSelectionModel.Count
            Get
                Return mRanges.Count
            End Get
        End Property

        Public ReadOnly Property Item(index As Integer) As CellRange Implements ISheetSelectionModel.Item
            Get
                Return mRanges(index)
            End Get
        End Property

        Public Sub ClearSelection() Implements ISheetSelectionModel.ClearSelection
            mRanges.Clear()
        End Sub

        Public Sub AddSelection(row As Integer, column As Integer, rowCount As Integer, columnCount As Integer) Implements ISheetSelectionModel.AddSelection
            mRanges.Add(New CellRange(row, column, rowCount, columnCount))
        End Sub
    End Class
End Namespace
