<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="opprescriptions.aspx.vb" Inherits="NS_OPPrescriptions" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <title>OP prescriptions</title>
    <script src="node_modules/jquery/dist/jquery.min.js"></script>
    <script>
        function ShowMessage(cssClass, text) {
            $('<p>').addClass(cssClass).text(text).prependTo(document.body);
        }
        function ShowError(title, message) {
            ShowMessage('error', title + ': ' + message);
        }
        function ShowSuccess() {
            ShowMessage('success', 'The selected medicines are saved in the IP prescription.');
        }
    </script>
    <style>
        .error { color: #b00000; }
        .success { color: #006000; }
        td, th { padding: 2px 8px; text-align: left; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="updPanel1" runat="server">
            <ContentTemplate>
                <table>
                    <tr><th></th><th>Medicine</th><th>Dosage</th><th>Frequency</th><th>Route</th><th>Period</th><th>Quantity</th><th>Remarks</th><th></th></tr>
                    <asp:Repeater ID="rptItemSelection" runat="server">
                        <ItemTemplate>
                            <tr>
                                <td>
                                    <asp:CheckBox ID="chkSelect" runat="server" />
                                    <input type="hidden" id="hidItemCode" runat="server" value='<%# Eval("ItemCode") %>' />
                                    <input type="hidden" id="hidFrequency" runat="server" value='<%# Eval("Frequency") %>' />
                                    <input type="hidden" id="hidExternalMedicine" runat="server" value='<%# Eval("ExternalMedicine") %>' />
                                    <input type="hidden" id="hidGenericCode" runat="server" value='<%# Eval("GenericCode") %>' />
                                    <input type="hidden" id="hidGenericName" runat="server" value='<%# Eval("GenericName") %>' />
                                    <input type="hidden" id="hidMedicineName" runat="server" value='<%# Eval("MedicineName") %>' />
                                    <input type="hidden" id="hidDosage" runat="server" value='<%# Eval("Dosage") %>' />
                                    <input type="hidden" id="hidFrequencyCode" runat="server" value='<%# Eval("FrequencyCode") %>' />
                                    <input type="hidden" id="hidFMCode" runat="server" value='<%# Eval("FMCode") %>' />
                                    <input type="hidden" id="hidRouteCode" runat="server" value='<%# Eval("RouteCode") %>' />
                                    <input type="hidden" id="hidRemarks" runat="server" value='<%# Eval("Remarks") %>' />
                                    <input type="hidden" id="hidRemarkCode" runat="server" value='<%# Eval("RemarkCode") %>' />
                                    <input type="hidden" id="hidStrength" runat="server" value='<%# Eval("Strength") %>' />
                                    <input type="hidden" id="hidUOMCode" runat="server" value='<%# Eval("UOMCode") %>' />
                                    <input type="hidden" id="hidPeriod" runat="server" value='<%# Eval("Period") %>' />
                                    <input type="hidden" id="hidPeriodType" runat="server" value='<%# Eval("PeriodType") %>' />
                                    <input type="hidden" id="hidTotalQty" runat="server" value='<%# Eval("TotalQty") %>' />
                                    <input type="hidden" id="hidMrp" runat="server" value='<%# Eval("Mrp") %>' />
                                    <input type="hidden" id="hidItemSlno" runat="server" value='<%# Eval("ItemSlno") %>' />
                                    <input type="hidden" id="hidStatus" runat="server" value='<%# Eval("Status") %>' />
                                    <input type="hidden" id="hidTime" runat="server" value='<%# Eval("Time") %>' />
                                    <input type="hidden" id="hidCatagoryAlias" runat="server" value='<%# Eval("CatagoryAlias") %>' />
                                    <input type="hidden" id="hidSaved" runat="server" value='<%# Eval("Saved") %>' />
                                    <input type="hidden" id="txtVisitDate" runat="server" value='<%# Eval("VisitDate") %>' />
                                </td>
                                <td><%# Eval("MedicineName") %> <%# Eval("Strength") %></td>
                                <td><%# Eval("Dosage") %> <%# Eval("UOMCode") %></td>
                                <td><%# Eval("Frequency") %></td>
                                <td><%# Eval("Route") %></td>
                                <td><%# Eval("Period") %> <%# Eval("PeriodType") %></td>
                                <td><%# Eval("TotalQty") %></td>
                                <td><%# Eval("Remarks") %></td>
                                <td><%# If(Eval("Saved") = "true", "Saved in IP prescription", "") %></td>
                            </tr>
                        </ItemTemplate>
                    </asp:Repeater>
                </table>
                <asp:Button ID="btSave" runat="server" Text="Save" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
