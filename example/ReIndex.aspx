<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<script runat="server">
  // Rebuilds the index from code: ?debug=1 crawls on this request and shows the crawl's lines;
  // ?folder= names another site folder for the index.
  void Page_Load(object sender, EventArgs e) {
    var start = Request.Url.GetLeftPart(UriPartial.Authority) + "/";
    if (Request.QueryString["request"] == "1") {
      // Runs the schedule, as an Enterprise licence may.
      try { new BrivoRa.NET.API.Indexer().RequestReIndex(false); Output.Text = "Schedule checked."; }
      catch (Exception ex) { Output.Text = "Refused: " + ex.Message; }
      return;
    }
    try {
      new BrivoRa.NET.API.Indexer().ReIndexSite(Request.QueryString["debug"] == "1", Request.QueryString["folder"] ?? Server.MapPath("~/"), start);
      Output.Text = "Reindexing started.";
    } catch (BrivoRa.NET.IndexInProgressException ex) {
      Output.Text = "In progress: " + ex.Message;
    }
  }
</script>
<html><head><title>Reindex</title></head>
<body>
<%-- The control only carries the search page's settings into this request's configuration. --%>
<Search:Settings id="SearchSettings" runat="server" ResultsControl="" FolderPath="/App_Data/"
  IndexPDFs="true" IndexTextFiles="true" EnablePdfTitleParsingFromMetadata="true" />
<p class="status"><asp:Literal id="Output" runat="server" /></p>
</body></html>
