<%@ Page Language="C#" %>
<html>
<head>
<title>Products</title>
<meta name="keywords" content="winch, anchor, rope">
<meta name="description" content="Rope winches and anchors for small boats.">
<meta name="area" content="Products">
<meta name="field:author" content="Grace Hopper">
</head>
<body>
<h1>Products</h1>
<p>The Mariner winch pulls a rope of up to twelve millimetres. Every anchor is galvanised steel.</p>
<p><a href="about.aspx">About us</a> <a href="./">Home</a></p>
</body>
</html>
