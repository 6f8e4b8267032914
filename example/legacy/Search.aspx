<%@ Page Language="C#" %>
<%@ Register TagPrefix="Search" Namespace="BrivoRa.NET.Interface" Assembly="BrivoRa.NET" %>
<%@ Import Namespace="BrivoRa.NET.Interface" %>
<%@ Register TagPrefix="ex" Namespace="Example" %>
<html>
<head><title>Legacy search</title></head>
<body>
<h1>Search</h1>
<form id="form1" runat="server">
  <input type="text" id="SearchTerm" runat="server" />
  <ex:KeepItemsSelect id="SearchType" runat="server">
    <option value="any">Any word</option>
    <option value="all">All words</option>
    <option value="exact">Exact phrase</option>
  </ex:KeepItemsSelect>
  <ex:KeepItemsSelect id="SearchArea" runat="server"><option value="">All areas</option></ex:KeepItemsSelect>
  <input type="submit" value="Search" />
  <Search:AreaFieldBinder id="Areas" runat="server" SearchAreaControl="SearchArea" />

  <Search:Settings id="SearchSettings" runat="server" Visible="true" ResultsControl="Results"
    SearchTermControl="SearchTerm" SearchTypeControl="SearchType" SearchAreaControl="SearchArea"
    FolderPath="/App_Data/" EnableLegacyIndexing="true" IndexPDFs="true" IndexTextFiles="true" EnablePdfTitleParsingFromMetadata="true"
    HighlightFoundTermPrefix="<b>" HighlightFoundTermSuffix="</b>"
    SiteIsCurrentlyBeingIndexedMessage="The site is currently being indexed. Progress: " />

  <Search:InformationWhenSearchNotRan id="NotRan" runat="server">
    <p class="notran">Type a word to search the site.</p>
  </Search:InformationWhenSearchNotRan>
  <Search:InformationWhenSearchRan id="Ran" runat="server">
    <p class="ran"><%# Search.Render(Container, "hasresults") %> results for <%# Search.Render(Page, "term") %></p>
  </Search:InformationWhenSearchRan>

  <asp:DataGrid id="Results" runat="server" AllowPaging="true" PageSize="3" AutoGenerateColumns="false" ShowHeader="false">
    <PagerStyle Mode="NumericPages" />
    <Columns><asp:TemplateColumn><ItemTemplate>
      <div class="result"><%# Search.Render(Container, "itemnumber") %>.
        <a href='<%# Search.Render(Container, "url") %>'><%# Search.Render(Container, "title") %></a>
        (<%# Search.Render(Container, "usage") %>%)
        <div class="description"><%# Search.Render(Container, "description") %></div>
      </div>
    </ItemTemplate></asp:TemplateColumn></Columns>
  </asp:DataGrid>
</form>
</body>
</html>
