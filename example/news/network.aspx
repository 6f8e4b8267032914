<%@ Page Language="C#" %>
<html>
<head>
<title>Network news</title>
<meta name="area" content="Company">
</head>
<body>
<h1>Network news</h1>
<p>Our shops are now connected to one network, and the new connection makes orders faster.</p>
<p><a href="../products.aspx">Products</a></p>
</body>
</html>
