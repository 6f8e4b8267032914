<%@ Page Language="C#" %>
<html>
<head>
<title>Harbour Tools home</title>
<meta name="keywords" content="tools, harbour, home">
<meta name="description" content="The home page of the Harbour Tools example site.">
</head>
<body>
<h1>Welcome to Harbour Tools</h1>
<p>We make rope winches and anchors for small boats.</p>
<ul>
<li><a href="about.aspx">About us</a></li>
<li><a href="products.aspx">Our products</a></li>
<li><a href="news/network.aspx">Network news</a></li>
<li><a href="private/secret.aspx">Private page</a></li>
<li><a href="hidden.aspx">Hidden page</a></li>
<li><a href="/docs/guide.pdf">Winch guide (PDF)</a></li>
<li><a href="docs/notes.txt">Release notes</a></li>
<li><a href="Search.aspx">Search</a></li>
<li><a href="http://other.example/elsewhere.aspx">Another site</a></li>
<li><a href="mailto:office@harbour.example">Write to us</a></li>
<li><a href="javascript:alert('hi')">Say hi</a></li>
</ul>
</body>
</html>
