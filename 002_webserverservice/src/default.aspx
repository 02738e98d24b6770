<%@ Page Language="vb" explicit="true" ContentType="text/html"  %>

<script runat="Server">
Sub Page_Load(ByVal Sender As Object, ByVal e As EventArgs)
Dim sReqestMode As String
Response.write("hi")

sReqestMode = Request.Form("mode")
If sReqestMode = "ok" Then
    Label1.Text = "Hello, " + Request.Form("input1")
End If
End Sub

</script>

<html>
<head>
    <title>This is ASP.NET</title>
</head>
<body>
<br>
    <form method="post" runat="server">
        <asp:TextBox id="input1" type="text" runat="server"/>
        <input id="Submit1" type="submit" value="send" runat="server">
        <input type="hidden" name="mode" value="ok" />
    </form>
<br>
<asp:Label id="Label1" font-size="20pt" runat="server" />
