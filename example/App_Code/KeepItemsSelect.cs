// Under Mono, HtmlSelect.DataBind() without a DataSource clears the options written in the page,
// where .NET leaves them. The search controls call DataBind on the type and area selects, so
// the example pages use this select, which keeps its options unless it has a data source.
namespace Example {
  public class KeepItemsSelect : System.Web.UI.HtmlControls.HtmlSelect {
    protected override void OnDataBinding(System.EventArgs e) {
      if (DataSource != null) base.OnDataBinding(e);
    }
  }
}
