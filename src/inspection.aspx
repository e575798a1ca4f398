<%@ Page AutoEventWireup="false" Inherits="inspection" %>
<%@ Register Assembly="FarPoint.Web.Spread" Namespace="FarPoint.Web.Spread" TagPrefix="FarPoint" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title></title>
    <style type="text/css">
        body { font-family: sans-serif; font-size: 14px; }
        .cssSearch { background: #e8e8e8; }
        .cssSearchAC { background: #ffb040; font-weight: bold; }
        .cssButton { min-width: 4em; }
        .cssButtonDE { min-width: 4em; color: #999; }
        .cssText { width: 4em; }
        .cssTextNU { width: 4em; background: #ddd; }
        .cssName { width: 10em; }
        .cssNameNU { width: 10em; background: #ddd; }
        .cssListBase { height: 260px; overflow: auto; border: 1px solid #888; }
        .cssInputNumberPanel { border: 2px solid #446; padding: 8px; margin: 8px 0; background: #f4f4ff; }
        .cssInputNumberArea { color: #225; }
        .cssInputNumberAreaAttention { color: #c00; font-weight: bold; }
        .fpSpread table { border-collapse: collapse; }
        .fpSpread th, .fpSpread td { border: 1px solid #aaa; padding: 2px 6px; cursor: pointer; }
        .fpSpread th { background: #dde; }
        .fpSpread td.fpSel { background: #8cf; }
    </style>
    <script type="text/javascript">
        window.onload = function () {
            var message = document.getElementById('hidMessage');
            if (message.value.length > 0) { alert(message.value); message.value = ''; }
            var reset = document.getElementById('hidResetScroll');
            var list = document.getElementById('pnlListBase');
            if (reset.value.length > 0 && list) { list.scrollTop = 0; }
            reset.value = '';
        };
        function moveListRow(step) {
            var selection = document.getElementById('sprList_sel').value.split(',');
            if (selection.length == 4) { fpSpreadSelect('sprList', parseInt(selection[0]) + step, parseInt(selection[1])); }
        }
    </script>
</head>
<body>
    <form id="frmInspection" runat="server">
        <asp:HiddenField ID="hidMessage" runat="server" />
        <asp:HiddenField ID="hidResetScroll" runat="server" />
        <asp:MultiView ID="mtvInspection" runat="server" ActiveViewIndex="0">
            <asp:View ID="vewMain" runat="server">
                <div>対象件数 <asp:Literal ID="ltrAreaDataCount" runat="server" /> 件</div>
                <table>
                    <tr>
                        <td><asp:Button ID="btnSelectTown" runat="server" Text="町丁目" CssClass="cssButton" /></td>
                        <td colspan="3"><asp:TextBox ID="txtTownCode" runat="server" MaxLength="3" AutoPostBack="true" CssClass="cssText" />
                            <asp:TextBox ID="txtTownName" runat="server" ReadOnly="true" CssClass="cssName" /></td>
                        <td><asp:Button ID="btnSearch" runat="server" Text="検索" /></td>
                    </tr>
                    <tr>
                        <td><asp:Button ID="btnSelectWard" runat="server" Text="投票区" CssClass="cssButton" /></td>
                        <td><asp:TextBox ID="txtWardCode" runat="server" MaxLength="2" AutoPostBack="true" CssClass="cssText" /></td>
                        <td><asp:Button ID="btnSearchWardPrev" runat="server" Text="◀" CssClass="cssButton" /></td>
                        <td><asp:Button ID="btnSearchWardNext" runat="server" Text="▶" CssClass="cssButton" /></td>
                    </tr>
                    <tr>
                        <td><asp:Button ID="btnBook" runat="server" Text="簿冊" CssClass="cssButton" /></td>
                        <td><asp:TextBox ID="txtBookNum" runat="server" MaxLength="3" AutoPostBack="true" CssClass="cssText" /></td>
                        <td><asp:Button ID="btnSearchBookPrev" runat="server" Text="◀" CssClass="cssButton" /></td>
                        <td><asp:Button ID="btnSearchBookNext" runat="server" Text="▶" CssClass="cssButton" /></td>
                    </tr>
                    <tr>
                        <td><asp:Button ID="btnPage" runat="server" Text="頁" CssClass="cssButton" /></td>
                        <td><asp:TextBox ID="txtPageNum" runat="server" MaxLength="3" AutoPostBack="true" CssClass="cssText" /></td>
                        <td><asp:Button ID="btnSearchPagePrev" runat="server" Text="◀" CssClass="cssButton" /></td>
                        <td><asp:Button ID="btnSearchPageNext" runat="server" Text="▶" CssClass="cssButton" /></td>
                    </tr>
                </table>
                <div>
                    <asp:Button ID="btnClear" runat="server" Text="クリア" CssClass="cssButton" />
                    <asp:Button ID="btnPause" runat="server" Text="中断" CssClass="cssButton" />
                    <asp:Button ID="btnEnd" runat="server" Text="終了" CssClass="cssButton" />
                    <button id="btnRowMoveUp" runat="server" type="button" onclick="moveListRow(-1)">▲</button>
                    <button id="btnRowMoveDown" runat="server" type="button" onclick="moveListRow(1)">▼</button>
                </div>
                <asp:Panel ID="pnlListMovePage" runat="server" Visible="false">
                    <asp:Button ID="btnListPagePrev" runat="server" Text="前ページ" CssClass="cssButton" />
                    <asp:Button ID="btnListPageNext" runat="server" Text="次ページ" CssClass="cssButton" />
                </asp:Panel>
                <asp:Panel ID="pnlListBase" runat="server" CssClass="cssListBase">
                    <FarPoint:FpSpread ID="sprList" runat="server" />
                </asp:Panel>
                <asp:Panel ID="pnlInputNumber" runat="server" Visible="false" DefaultButton="btnEndInputNum" CssClass="cssInputNumberPanel">
                    <asp:Label ID="lblInputNumTitle" runat="server" />
                    <input type="text" id="txtInputNum" runat="server" />
                    <asp:Button ID="btnEndInputNum" runat="server" Text="決定" CssClass="cssButton" />
                    <div><asp:Label ID="lblInputNumArea" runat="server" /></div>
                </asp:Panel>
            </asp:View>
            <asp:View ID="vewSelectTown" runat="server">
                <FarPoint:FpSpread ID="sprSelectTown" runat="server" />
                <asp:Button ID="btnSelectDecisionTown" runat="server" Text="決定" CssClass="cssButton" />
                <asp:Button ID="btnSelectClearTown" runat="server" Text="クリア" CssClass="cssButton" />
                <asp:Button ID="btnSelectCancelTown" runat="server" Text="戻る" CssClass="cssButton" />
            </asp:View>
            <asp:View ID="vewSelectWard" runat="server">
                <FarPoint:FpSpread ID="sprSelectWard" runat="server" />
                <asp:Button ID="btnSelectDecisionWard" runat="server" Text="決定" CssClass="cssButton" />
                <asp:Button ID="btnSelectClearWard" runat="server" Text="クリア" CssClass="cssButton" />
                <asp:Button ID="btnSelectCancelWard" runat="server" Text="戻る" CssClass="cssButton" />
            </asp:View>
            <asp:View ID="vewPause" runat="server">
                <p>中断中です。</p>
                <asp:Button ID="btnEndPause" runat="server" Text="再開" CssClass="cssButton" />
            </asp:View>
            <asp:View ID="vewDBError" runat="server">
                <p>データベースのエラーが発生しました。</p>
                <asp:Label ID="lblDBErrorMsg" runat="server" />
            </asp:View>
        </asp:MultiView>
    </form>
</body>
</html>
