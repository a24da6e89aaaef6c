<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Store_PSMandatoryFields.aspx.vb" Inherits="PharmacyStore_PSMandatoryFields" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Mandatory Fields</title>
    <script type="text/javascript">
        function ShowError(title, message) {
            alert(title + ': ' + message);
        }

        // Shows the list a page of 20 rows at a time
        var pageNo = 0;
        function setPageNation(page) {
            var rows = document.getElementById('tblFields').tBodies[0].rows, count = Math.max(1, Math.ceil(rows.length / 20));
            pageNo = Math.max(0, Math.min(count - 1, page === undefined ? pageNo : page));
            for (var i = 0; i < rows.length; i++) rows[i].style.display = Math.floor(i / 20) == pageNo ? '' : 'none';
            document.getElementById('pageNo').innerHTML = 'Page ' + (pageNo + 1) + ' of ' + count;
        }
    </script>
</head>
<body onload="setPageNation()">
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <table id="tblFields">
                    <thead><tr><th>Field</th><th>Required</th></tr></thead>
                    <tbody>
                        <asp:Repeater ID="rptpat" runat="server">
                            <ItemTemplate>
                                <tr>
                                    <td colspan='<%# Eval("cspan") %>' style='<%# Eval("HStyle") %>'><%# Eval("MDC_FIELDDESC") %></td>
                                    <td style='display:<%# Eval("display") %>'>
                                        <asp:CheckBox ID="chkClose" runat="server" Checked='<%# Eval("MDC_REQ").ToString() = "Y" %>' />
                                        <input type="hidden" id="hdnfield" runat="server" value='<%# Eval("MDC_FIELD") %>' />
                                        <input type="hidden" id="hdnscreen" runat="server" value='<%# Eval("MDC_SCREEN") %>' />
                                        <input type="hidden" id="hdnmodule" runat="server" value='<%# Eval("MDC_MODULE") %>' />
                                    </td>
                                </tr>
                            </ItemTemplate>
                        </asp:Repeater>
                    </tbody>
                </table>
                <a href="#" onclick="setPageNation(pageNo - 1); return false;">&lt;</a>
                <span id="pageNo"></span>
                <a href="#" onclick="setPageNation(pageNo + 1); return false;">&gt;</a>
                <br />
                <asp:Button ID="btngenerate" runat="server" Text="Generate" />
                <asp:Button ID="Btupdate" runat="server" Text="Update" />
                <asp:Button ID="btclose" runat="server" Text="Close" OnClientClick="window.close(); return false;" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
