<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<%@ Register TagPrefix="ex" Namespace="Example" %>
<script runat="server">
  // Runs the same search through Settings.GetSearchResultsDataView and API.Querier.Query;
  // ?area= narrows the API's search.
  void Page_Load(object sender, EventArgs e) {
    var view = SearchSettings.GetSearchResultsDataView();
    var api = new BrivoRa.NET.API.Querier().Query(Request.QueryString["q"] ?? "", "", Request.QueryString["area"] ?? "", true, true);
    var html = new System.Text.StringBuilder();
    if (view != null) foreach (System.Data.DataRowView row in view) html.Append("<li class=\"view\">" + row["Url"] + "</li>");
    foreach (System.Data.DataRowView row in api) html.Append("<li class=\"api\">" + row["Url"] + "</li>");
    Output.Text = html.ToString();
  }
</script>
<html>
<head><title>Search from code</title></head>
<body>
<form id="form1" runat="server">
  <input type="text" id="SearchTerm" runat="server" />
  <ex:KeepItemsSelect id="SearchType" runat="server"><option value="any">Any word</option></ex:KeepItemsSelect>
  <ex:KeepItemsSelect id="SearchArea" runat="server"><option value="">All areas</option></ex:KeepItemsSelect>
  <Search:Settings id="SearchSettings" runat="server" ResultsControl="" SearchTermControl="SearchTerm" SearchTypeControl="SearchType" SearchAreaControl="SearchArea"
    FolderPath="/App_Data/" IndexPDFs="true" IndexTextFiles="true" EnablePdfTitleParsingFromMetadata="true" />
  <ul><asp:Literal id="Output" runat="server" /></ul>
</form>
</body>
</html>
