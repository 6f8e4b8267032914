<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<%@ Import Namespace="BrivoRa.NET.Interface" %>
<%@ Register TagPrefix="ex" Namespace="Example" %>
<html>
<head><title>Search with stemming</title></head>
<body>
<form id="form1" runat="server">
  <input type="text" id="SearchTerm" runat="server" />
  <ex:KeepItemsSelect id="SearchType" runat="server"><option value="any">Any word</option><option value="all">All words</option><option value="exact">Exact phrase</option></ex:KeepItemsSelect>
  <ex:KeepItemsSelect id="SearchArea" runat="server"><option value="">All areas</option></ex:KeepItemsSelect>
  <input type="submit" value="Search" />
  <Search:Settings id="SearchSettings" runat="server" Visible="true" ResultsControl="ResultList" EnableStemming="true"
    SearchTermControl="SearchTerm" SearchTypeControl="SearchType" SearchAreaControl="SearchArea" FolderPath="/App_Data/"
    HighlightFoundTermPrefix="<b>" HighlightFoundTermSuffix="</b>"
    IndexPDFs="true" IndexTextFiles="true" EnablePdfTitleParsingFromMetadata="true" />
  <asp:DataList id="ResultList" runat="server">
    <ItemTemplate>
      <p class="item"><a href='<%# Search.Render(Container, "url") %>'><%# Search.Render(Container, "title") %></a>
      <span class="description"><%# Search.Render(Container, "description") %></span></p>
    </ItemTemplate>
  </asp:DataList>
</form>
</body>
</html>
