<%@ Page AutoEventWireup="false" Inherits="Reports_report_SaleByProductQtyMonthYear" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Sale by Product Qty</title></head>
<body>
<form id="form1" runat="server">
<div id="errorMsg" runat="server"></div>
<div id="showPage" runat="server">
  <input type="hidden" id="SelShopName" runat="server" />
  <input type="hidden" id="SelShopIDList" runat="server" />
  <input type="hidden" id="SelProductGroupIDList" runat="server" />
  <input type="hidden" id="SelProductDeptIDList" runat="server" />
  <input type="hidden" id="SelProductIDList" runat="server" />
  <h3><asp:Label ID="lblHeader" runat="server" /></h3>
  <table id="tbCondition" runat="server">
    <tr><td colspan="3"><asp:DropDownList ID="cboShop" runat="server" AutoPostBack="true" /></td></tr>
    <tr><td colspan="3">
      <asp:RadioButton ID="optMonthly" runat="server" GroupName="ReportType" Checked="true" Text="Monthly" />
      <asp:DropDownList ID="cboMonthlyMonth" runat="server" /> <asp:DropDownList ID="cboMonthlyYear" runat="server" />
      <asp:RadioButton ID="optYearLy" runat="server" GroupName="ReportType" Text="Yearly" />
      <asp:DropDownList ID="cboYearlyYear" runat="server" />
    </td></tr>
    <tr valign="top">
      <td><asp:Label ID="lblSelectProductGroup" runat="server" /><br />
        <asp:CheckBox ID="chkSelAllProductGroup" runat="server" AutoPostBack="true" />
        <asp:CheckBoxList ID="chkbProductGroup" runat="server" AutoPostBack="true" /></td>
      <td><asp:Label ID="lblSelectProductDept" runat="server" /><br />
        <asp:CheckBox ID="chkSelAllProductDept" runat="server" AutoPostBack="true" />
        <asp:CheckBoxList ID="chkbProductDept" runat="server" AutoPostBack="true" /></td>
      <td><asp:Label ID="lblSelectProduct" runat="server" /><br />
        <asp:CheckBox ID="chkSelAllProduct" runat="server" AutoPostBack="true" />
        <asp:CheckBoxList ID="chkbProduct" runat="server" /></td>
    </tr>
    <tr><td colspan="3"><asp:Button ID="cmdDisplayReport" runat="server" /></td></tr>
  </table>
  <div id="dvPrint" runat="server"><asp:LinkButton ID="cmdExportData" runat="server" /></div>
  <div id="HeaderResult" runat="server"></div>
  <div id="CreateReportDate" runat="server"></div>
  <div id="ResultData" runat="server"></div>
</div>
</form>
</body>
</html>
