<%@ Page Language="C#" %>
<script runat="server">
  // Rebuilds the index from code: ?debug=1 crawls on this request and shows the crawl's lines.
  void Page_Load(object sender, EventArgs e) {
    var start = "http://" + Request.ServerVariables["HTTP_HOST"] + "/";
    try {
      new BrivoRa.NET.API.Indexer().ReIndexSite(Request.QueryString["debug"] == "1", Server.MapPath("~/"), start);
      Output.Text = "Reindexing started.";
    } catch (BrivoRa.NET.IndexInProgressException ex) {
      Output.Text = "In progress: " + ex.Message;
    }
  }
</script>
<html><head><title>Reindex</title></head>
<body><p class="status"><asp:Literal id="Output" runat="server" /></p></body></html>
