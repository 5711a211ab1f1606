<%@ Page Language="C#" AutoEventWireup="true" Inherits="Contact" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Контакты</title>
</head>
<body>
    <h2>Контакты</h2>
    <p>По вопросам работы с регистрацией документов обращайтесь к администратору системы.</p>
    <p><a href="Default.aspx">На главную</a></p>
</body>
</html>
