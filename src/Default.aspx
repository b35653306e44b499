<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="_Default.aspx.vb" Inherits="classdemo._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>People</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Literal ID="litX" runat="server" />
        <asp:DataGrid ID="dgX" runat="server" AutoGenerateColumns="false" DataKeyField="ID" AllowPaging="true" ShowFooter="true">
            <Columns>
                <asp:TemplateColumn HeaderText="Last name">
                    <ItemTemplate><%# Eval("sLastName") %></ItemTemplate>
                    <EditItemTemplate><asp:TextBox ID="sLastName" runat="server" Text='<%# Eval("sLastName") %>' /></EditItemTemplate>
                    <FooterTemplate><asp:TextBox ID="sLastName" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="First name">
                    <ItemTemplate><%# Eval("sFirstName") %></ItemTemplate>
                    <EditItemTemplate><asp:TextBox ID="sFirstName" runat="server" Text='<%# Eval("sFirstName") %>' /></EditItemTemplate>
                    <FooterTemplate><asp:TextBox ID="sFirstName" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Date of birth">
                    <EditItemTemplate><asp:TextBox ID="sDOB" runat="server" /></EditItemTemplate>
                    <FooterTemplate><asp:TextBox ID="sDOB" runat="server" /></FooterTemplate>
                </asp:TemplateColumn>
                <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
                <asp:TemplateColumn>
                    <ItemTemplate><asp:Button ID="btnDelete" runat="server" Text="Delete" CommandName="Delete" /></ItemTemplate>
                    <FooterTemplate><asp:Button ID="btnInsert" runat="server" Text="Insert" CommandName="Insert" /></FooterTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
