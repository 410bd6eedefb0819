<%@ Page AutoEventWireup="false" Inherits="Preferences_settingKDS" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>KDS Setting</title>
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 13px; }
        table.blue { border-collapse: collapse; }
        table.blue th { background: #36c; color: #fff; padding: 4px; }
        table.blue td { border: 1px solid #9bd; padding: 4px; }
        .error { color: #c00; }
    </style>
    <script type="text/javascript">
        // The server ticks again, from these hidden lists, the items of a list that it binds anew.
        function keepTickedLists() {
            var lists = { chkbProductGroup: 'SelProductGroupIDList', chkbProductDept: 'SelProductDeptIDList', chkbProduct: 'SelProductIDList' };
            for (var id in lists) {
                var ticked = document.querySelectorAll('#' + id + ' input:checked'), ids = [];
                for (var i = 0; i < ticked.length; i++) ids.push(ticked[i].value);
                document.getElementById(lists[id]).value = ids.join(',');
            }
        }
    </script>
</head>
<body>
<form id="mainForm" runat="server" onsubmit="keepTickedLists()">
    <div id="dvAccessDenied" runat="server" class="error"></div>
    <input type="hidden" id="SelShopID" runat="server" />
    <input type="hidden" id="SelProductGroupIDList" runat="server" />
    <input type="hidden" id="SelProductDeptIDList" runat="server" />
    <input type="hidden" id="SelProductIDList" runat="server" />
    <input type="hidden" id="selKDSStep" runat="server" />
    <input type="hidden" id="selKDSPerStep" runat="server" />
    <input type="hidden" id="selSetKDSBy" runat="server" />
    <div id="showContent" runat="server">
        <h2><asp:Label ID="lblHeader" runat="server" /></h2>
        <table>
            <tr><td><asp:Label ID="lblShopName" runat="server" /></td>
                <td><asp:DropDownList ID="cboShopName" runat="server" AutoPostBack="true" /></td></tr>
            <tr><td><asp:Label ID="lblKDSStep" runat="server" /></td>
                <td><asp:DropDownList ID="cboKDSStep" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblKDSPerStep" runat="server" /></td>
                <td><asp:DropDownList ID="cboKDSIDPerStep" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblSetKDSBy" runat="server" /></td>
                <td><asp:RadioButton ID="optSetByProductGroup" runat="server" GroupName="SetKDSBy" AutoPostBack="true" />
                    <asp:RadioButton ID="optSetByProductDept" runat="server" GroupName="SetKDSBy" AutoPostBack="true" />
                    <asp:RadioButton ID="optSetByProduct" runat="server" GroupName="SetKDSBy" AutoPostBack="true" /></td></tr>
        </table>
        <div id="pnlProductGroup" runat="server">
            <table id="tbProductGroup" runat="server"><tr><td>
                <asp:Label ID="lblSelectProductGroup" runat="server" />
                <asp:CheckBox ID="chkSelAllProductGroup" runat="server" AutoPostBack="true" />
                <asp:CheckBoxList ID="chkbProductGroup" runat="server" AutoPostBack="true" RepeatColumns="4" />
            </td></tr></table>
        </div>
        <div id="pnlProductDept" runat="server">
            <table id="tbProductDept" runat="server"><tr><td>
                <asp:Label ID="lblSelectProductDept" runat="server" />
                <asp:CheckBox ID="chkSelAllProductDept" runat="server" AutoPostBack="true" />
                <asp:CheckBoxList ID="chkbProductDept" runat="server" AutoPostBack="true" RepeatColumns="4" />
            </td></tr></table>
        </div>
        <div id="pnlProduct" runat="server">
            <table id="tbProduct" runat="server"><tr><td>
                <asp:Label ID="lblSelectProduct" runat="server" />
                <asp:CheckBox ID="chkSelAllProduct" runat="server" AutoPostBack="true" />
                <asp:CheckBoxList ID="chkbProduct" runat="server" RepeatColumns="4" />
            </td></tr></table>
        </div>
        <p><asp:Button ID="cmdDisplayData" runat="server" /></p>
        <div id="dvUpdateText" runat="server"></div>
        <div id="dvErrorMsg" runat="server" class="error"></div>
        <asp:Button ID="cmdSaveData" runat="server" />
        <div id="dvDisplaySetting" runat="server"></div>
        <asp:Button ID="cmdSaveData2" runat="server" />
    </div>
</form>
</body>
</html>
