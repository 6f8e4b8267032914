<%@ Page Language="C#" %>
<html><head><title>Secret plans</title></head>
<body><p>This page is kept out by robots.txt: zeppelin plans.</p></body></html>
