<%@ Page Language="C#" %>
<html><head><title>Legacy shelf</title><meta name="area" content="Archive"></head>
<body><p>The old shelf holds brass lanterns.</p></body></html>
