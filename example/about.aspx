<%@ Page Language="C#" %>
<html>
<head>
<title>About Harbour Tools</title>
<meta name="keywords" content="company, history, anchors">
<meta name="description" content="Who we are and how we started making anchors.">
<meta name="area" content="Company">
<meta name="field:author" content="Ada Lovelace">
</head>
<body>
<h1>About us</h1>
<p>Harbour Tools was founded in 1982 by a family of sailors. Our anchors hold in sand and mud.</p>
<p><a href="products.aspx">See the products</a></p>
</body>
</html>
