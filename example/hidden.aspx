<%@ Page Language="C#" %>
<html><head><title>Hidden page</title><meta name="robots" content="noindex"></head>
<body><p>This page asks not to be indexed: submarine plans.</p></body></html>
