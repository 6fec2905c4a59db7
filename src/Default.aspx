<%@ Page AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="SiePdvWeb._Default" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <title>Reportes Web</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Image ID="Image4" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:UpdatePanel ID="Up1" runat="server" UpdateMode="Conditional">
            <ContentTemplate>
                <p><asp:Label ID="lblAmount" runat="server" /></p>
                <p>
                    <asp:Button ID="btn27" runat="server" Text="Ventas del día" />
                    <asp:Button ID="btn30" runat="server" Text="Estadística de ventas" />
                    <asp:Button ID="btn16" runat="server" Text="Cortesías y descuentos" />
                    <asp:Button ID="btn17" runat="server" Text="Cancelaciones" />
                    <asp:Button ID="btn11" runat="server" Text="Alto movimiento de PLU por cantidad" />
                </p>
                <asp:Label ID="Label1" runat="server" Text="Mensaje:" />
                <asp:Label ID="lblMsg" runat="server" />
                <p>
                    <asp:Label ID="Label4" runat="server" Text="Sucursal:" />
                    <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="True" />
                </p>
                <p>
                    <asp:Label ID="Label2" runat="server" Text="Contraseña:" />
                    <asp:TextBox ID="txtPsw" runat="server" TextMode="Password" />
                </p>
            </ContentTemplate>
            <Triggers>
                <asp:PostBackTrigger ControlID="btn27" />
                <asp:PostBackTrigger ControlID="btn30" />
                <asp:PostBackTrigger ControlID="btn16" />
                <asp:PostBackTrigger ControlID="btn17" />
                <asp:PostBackTrigger ControlID="btn11" />
            </Triggers>
        </asp:UpdatePanel>
        <asp:Image ID="Image3" runat="server" />
    </form>
</body>
</html>
