<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<html><head><title>Express integrator</title></head>
<body>
<form id="searchForm" runat="server">
  <Search:ExpressIntegrator id="InForm" runat="server" />
</form>
<div id="outside"><Search:ExpressIntegrator id="OutsideForm" runat="server" /></div>
</body></html>
