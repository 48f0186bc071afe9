<%@ Page AutoEventWireup="false" Inherits="SQLServer.WebForm1" %>
<!DOCTYPE html>
<html>
<head>
    <title>Database tables</title>
    <style type="text/css">
        body { font-family: Verdana, Arial, sans-serif; font-size: 12px; }
        .abs { position: absolute; }
        .panel { position: absolute; border: 1px solid #99a; padding: 6px; background: #f4f4fa; }
        .panel div { margin: 3px 0; }
        .panel span.cap { display: inline-block; width: 110px; }
    </style>
    <script type="text/javascript">
        function setId(id) { document.getElementById('txtId').value = id; }
    </script>
</head>
<body>
<form id="Form1" method="post" runat="server">
    <input type="hidden" name="txtId" id="txtId" />

    <asp:Label ID="lblNumRecs" runat="server" CssClass="abs" style="left:10px;top:0px" />
    <asp:Label ID="lblMode" runat="server" CssClass="abs" style="left:150px;top:0px" />
    <asp:Label ID="Label1" runat="server" CssClass="abs" style="left:480px;top:0px" />
    <asp:HyperLink ID="hplHelp1" runat="server" CssClass="abs" style="left:640px;top:0px" Text="Help" />

    <asp:Button ID="btnSetup" runat="server" CssClass="abs" style="left:3px;top:24px" Text="Setup" />
    <asp:Button ID="btnAddNew" runat="server" CssClass="abs" style="left:70px;top:24px" Text="New Record" />
    <asp:Button ID="btnCancel2" runat="server" CssClass="abs" style="left:85px;top:0px" Text="Cancel" Visible="False" />
    <asp:Button ID="btnFirstRec" runat="server" CssClass="abs" style="left:175px;top:24px" Text="First" />
    <asp:Button ID="btnPrevRec" runat="server" CssClass="abs" style="left:225px;top:24px" Text="Prev" />
    <asp:Button ID="btnNextRec" runat="server" CssClass="abs" style="left:275px;top:24px" Text="Next" />
    <asp:Button ID="btnLastRec" runat="server" CssClass="abs" style="left:325px;top:24px" Text="Last" />
    <asp:Button ID="btnTableMode" runat="server" CssClass="abs" style="left:390px;top:24px" Text="Table Mode" />
    <asp:Button ID="btnSQLMode" runat="server" CssClass="abs" style="left:480px;top:24px" Text="Look-Up Mode" />

    <asp:DataGrid ID="DataGrid1" runat="server" CssClass="abs" style="left:0px;top:55px" AllowPaging="True"
        CellPadding="3" BorderWidth="1" HeaderStyle-Font-Bold="True" PagerStyle-Mode="NumericPages"
        OnDeleteCommand="DataGrid1_delete" OnEditCommand="DataGrid1_Edit" OnPageIndexChanged="DataGrid1_PageIndexChanged">
        <Columns>
            <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            <asp:ButtonColumn Text="Edit" CommandName="Edit" />
        </Columns>
    </asp:DataGrid>

    <asp:Button ID="btnGrid" runat="server" CssClass="abs" style="left:0px;top:20px" Text="Back" Visible="False" />
    <asp:DataGrid ID="Datagrid2" runat="server" CssClass="abs" style="left:0px;top:50px" CellPadding="3" BorderWidth="1"
        Visible="False" OnEditCommand="Datagrid2_EditCommand" AutoGenerateColumns="False">
        <Columns>
            <asp:ButtonColumn Text="Edit" CommandName="Edit" />
            <asp:BoundColumn DataField="Field Name" HeaderText="Field Name" ReadOnly="True" />
            <asp:BoundColumn DataField="Field Value" HeaderText="Field Value" ReadOnly="True" />
        </Columns>
    </asp:DataGrid>
    <asp:Button ID="btnUpdate" runat="server" CssClass="abs" style="left:3px;top:20px" Text="Update" Visible="False" />
    <asp:Button ID="btnCancel" runat="server" CssClass="abs" style="left:70px;top:20px" Text="Cancel" Visible="False" CausesValidation="False" />
    <asp:Button ID="btnCopy" runat="server" CssClass="abs" style="left:140px;top:0px" Text="Copy" Visible="False" />
    <asp:CustomValidator ID="CustomValidator1" runat="server" CssClass="abs" style="left:70px;top:3px;color:red"
        ControlToValidate="txtFieldValue" ValidateEmptyText="True" />
    <asp:TextBox ID="txtFieldValue" runat="server" CssClass="abs" style="left:3px;top:50px" Width="400px" Visible="False" />
    <asp:CheckBox ID="chkValue" runat="server" CssClass="abs" style="left:3px;top:50px" Visible="False" />

    <div class="abs" style="left:0px;top:30px">
        <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    </div>

    <asp:Panel ID="pnlSetup" runat="server" CssClass="panel" style="left:8px;top:50px;width:620px" Visible="False">
        <div><asp:Label ID="lbltables" runat="server" CssClass="cap" Text="Table:" />
            <asp:DropDownList ID="drpTables" runat="server" AutoPostBack="True" />
            <asp:CheckBox ID="chkShowPrimary" runat="server" AutoPostBack="True" Text="Only tables with a primary key" /></div>
        <div><asp:Label ID="lblPKName" runat="server" CssClass="cap" Text="Primary key:" />
            <asp:Label ID="lblPrimaryKey" runat="server" /></div>
        <div><asp:Label ID="lblAvailableFields" runat="server" CssClass="cap" Text="Fields:" />
            <asp:DropDownList ID="drpColumns" runat="server" />
            <asp:Button ID="btnSelectField" runat="server" Text="Select" />
            <asp:Button ID="btnSelectAll" runat="server" Text="Select All" /></div>
        <div><asp:Label ID="lblSelectedFields" runat="server" CssClass="cap" Text="Selected fields:" />
            <asp:DropDownList ID="drpSelectedFields" runat="server" />
            <asp:Button ID="btnRemoveField" runat="server" Text="Remove" />
            <asp:Button ID="Button3" runat="server" Text="Clear" />
            <asp:Button ID="btnQuery" runat="server" Text="Query" /></div>
        <div><asp:Label ID="lblOrder" runat="server" CssClass="cap" Text="Sort by:" />
            <asp:DropDownList ID="drpSortField" runat="server" /></div>
        <div><asp:Label ID="lblCriteria" runat="server" CssClass="cap" Text="Filter (selected field):" />
            <asp:DropDownList ID="drpOperator" runat="server">
                <asp:ListItem Value="=">=</asp:ListItem>
                <asp:ListItem Value="begins with">begins with</asp:ListItem>
                <asp:ListItem Value="ends with">ends with</asp:ListItem>
                <asp:ListItem Value="contains">contains</asp:ListItem>
            </asp:DropDownList>
            <asp:TextBox ID="txtCriteria" runat="server" />
            <asp:Button ID="btnFilter" runat="server" Text="Filter" />
            <asp:CheckBox ID="chkNoFilter" runat="server" AutoPostBack="True" Text="No Filter" /></div>
    </asp:Panel>

    <asp:Panel ID="pnlSQLMode" runat="server" CssClass="panel" style="left:8px;top:50px;width:760px" Visible="False">
        <div><asp:Label ID="lblBaseTable" runat="server" CssClass="cap" Text="Table:" />
            <asp:DropDownList ID="drpBaseTables" runat="server" AutoPostBack="True" />
            <asp:Label ID="lblBaseFields" runat="server" Text="Field:" />
            <asp:DropDownList ID="drpBaseFields" runat="server" />
            <asp:Button ID="btnAddField" runat="server" Text="Add" />
            <asp:Button ID="btnAddAllFields" runat="server" Text="Add All" /></div>
        <div><asp:Label ID="lblSelectedFields2" runat="server" CssClass="cap" Text="Selected fields:" />
            <asp:DropDownList ID="drpSelectedFields2" runat="server" AutoPostBack="True" />
            <asp:Button ID="btnRemoveField2" runat="server" Text="Remove" />
            <asp:Button ID="btnRemoveAllFields" runat="server" Text="Remove All" /></div>
        <div><asp:Label ID="lblLinkTables" runat="server" CssClass="cap" Text="Link to table:" />
            <asp:DropDownList ID="drpLinkTables" runat="server" AutoPostBack="True" />
            <asp:Label ID="lblLinkFields" runat="server" Text="Field:" />
            <asp:DropDownList ID="drpLinkFields" runat="server" />
            <asp:Button ID="btnLink" runat="server" Text="Link" />
            <asp:Label ID="lblLinkedField" runat="server" /></div>
        <div><asp:CheckBox ID="chkCriteria" runat="server" Text="Criteria:" />
            <asp:DropDownList ID="drpCriteria" runat="server" />
            <asp:DropDownList ID="drpOperator2" runat="server">
                <asp:ListItem Value="=">=</asp:ListItem>
                <asp:ListItem Value="begins with">begins with</asp:ListItem>
                <asp:ListItem Value="ends with">ends with</asp:ListItem>
                <asp:ListItem Value="contains">contains</asp:ListItem>
            </asp:DropDownList>
            <asp:TextBox ID="txtCriteria2" runat="server" />
            <asp:DropDownList ID="drpANDOD" runat="server">
                <asp:ListItem Value="AND ">AND</asp:ListItem>
                <asp:ListItem Value="OR ">OR</asp:ListItem>
            </asp:DropDownList>
            <asp:Button ID="btnCriteria" runat="server" Text="Add Criteria" />
            <asp:Button ID="Button1" runat="server" Text="Clear" /></div>
        <div><asp:TextBox ID="txtCriteriaBox" runat="server" Width="740px" /></div>
        <div><asp:CheckBox ID="chkSortField" runat="server" Text="Sort by:" />
            <asp:DropDownList ID="drpSortField2" runat="server" />
            <asp:CheckBox ID="chkGoToLast" runat="server" Text="Go to last page" /></div>
        <div><asp:DropDownList ID="drpLookupList" runat="server" AutoPostBack="True" />
            <asp:TextBox ID="txtLookupList" runat="server" AutoPostBack="True" />
            <asp:Button ID="btnExecute" runat="server" Text="Execute" />
            <asp:Button ID="btnExecuteSQL" runat="server" Text="Execute SQL" />
            <asp:Button ID="btnDelete" runat="server" Text="Delete" />
            <asp:HyperLink ID="hplHelp2" runat="server" Text="Help" /></div>
    </asp:Panel>

    <asp:Panel ID="pnlDBConnect" runat="server" CssClass="panel" style="left:8px;top:340px;width:620px" Visible="False">
        <div><asp:Label ID="lblServerName" runat="server" CssClass="cap" Text="Server name:" />
            <asp:TextBox ID="txtServerName" runat="server" /></div>
        <div><asp:Label ID="lblDatabase" runat="server" CssClass="cap" Text="Database:" />
            <asp:TextBox ID="txtDatabase" runat="server" /></div>
        <div><asp:Label ID="lblUserName" runat="server" CssClass="cap" Text="User name:" />
            <asp:TextBox ID="txtUserName" runat="server" /></div>
        <div><asp:Label ID="lblPassword" runat="server" CssClass="cap" Text="Password:" />
            <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
            <asp:Button ID="btnChangeDB" runat="server" Text="Change DB" /></div>
        <div><span class="cap">Page size:</span>
            <asp:TextBox ID="txtPageSize" runat="server" Width="40px" />
            <asp:Button ID="btnChangePageSize" runat="server" Text="Change Page Size" /></div>
    </asp:Panel>

    <asp:Label ID="lblSQL" runat="server" CssClass="abs" style="left:8px;top:480px" Visible="False" />
</form>
</body>
</html>
