<%@ Page Language="C#" AutoEventWireup="true" Inherits="Account_Login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Вход</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2>Вход</h2>
        <p>Имя пользователя: <asp:TextBox ID="TextBox1" runat="server" /></p>
        <p>Пароль: <asp:TextBox ID="TextBox2" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="Button1" runat="server" Text="Войти" OnClick="trylogin" /></p>
        <p><asp:Label ID="Label1" runat="server" ForeColor="Red" /></p>
    </form>
</body>
</html>
