public partial class EmailCampaignDetail_View
{
    protected global::System.Web.UI.WebControls.HyperLink hlinkExit;
    protected global::System.Web.UI.WebControls.DataList dlCampaign;
}
