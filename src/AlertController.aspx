<%@ Page CodeBehind="AlertController.aspx.vb" Inherits="openCgm_en.AlertController" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <title>openCgm</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
