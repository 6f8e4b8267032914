<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<%@ Import Namespace="BrivoRa.NET.Interface" %>
<%@ Register TagPrefix="ex" Namespace="Example" %>
<html>
<head><title>Search with a list</title></head>
<body>
<form id="form1" runat="server">
  <input type="text" id="SearchTerm" runat="server" />
  <ex:KeepItemsSelect id="SearchType" runat="server"><option value="any">Any word</option><option value="all">All words</option><option value="exact">Exact phrase</option></ex:KeepItemsSelect>
  <ex:KeepItemsSelect id="SearchArea" runat="server"><option value="">All areas</option></ex:KeepItemsSelect>
  <input type="submit" value="Search" />
  <Search:Settings id="SearchSettings" runat="server" Visible="true" ResultsControl="ResultList"
    SearchTermControl="SearchTerm" SearchTypeControl="SearchType" SearchAreaControl="SearchArea" FolderPath="/App_Data/" ResultsFilter="S_MapType = 'Html'"
    IndexPDFs="true" IndexTextFiles="true" EnablePdfTitleParsingFromMetadata="true" />
  <asp:Repeater id="ResultList" runat="server">
    <ItemTemplate>
      <p class="item"><%# Search.Render(Container, "pageid") %>: <a href='<%# Search.Render(Container, "url") %>'><%# Search.Render(Container, "title") %></a> <%# Search.Render(Container, "date") %></p>
    </ItemTemplate>
  </asp:Repeater>
</form>
</body>
</html>
