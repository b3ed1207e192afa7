/*
 * User control that, on first load, reads an integer campaign_id from the query string, binds that
 * campaign's data to dlCampaign, and points the exit link back to the referring page.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Web.Profile;

public partial class EmailCampaignDetail_View : System.Web.UI.UserControl
{
    private void InitializeComponent()
    {
    }

    private void Page_Init(object sender, EventArgs e)
    {
        InitializeComponent();
    }
    
    protected void Page_Load(object sender, EventArgs e)
    {
        // Binding happens only on the first request, so postbacks skip rebinding.
        if (!Page.IsPostBack)
        {
            if (!string.IsNullOrEmpty(Request.QueryString["campaign_id"]))
            {
                // Convert.ToInt32 throws FormatException when campaign_id is not numeric, e.g.
                // "abc".
                InitCampaignDetail(Convert.ToInt32(Request.QueryString["campaign_id"]));
                // Without a Referer header, the exit link falls back to the campaign management
                // page.
                hlinkExit.NavigateUrl =  (Request.ServerVariables["HTTP_REFERER"] != null ? Request.ServerVariables["HTTP_REFERER"] : "~/Management/Campaign/campaignMgt.aspx");
            }
            else {
                Response.Redirect(hlinkExit.NavigateUrl);
            }
        }
    }

    private void InitCampaignDetail( int intCampaignID) {
        this.dlCampaign.DataSource = Spread.Manager.EmailCampaignM.dsGetCampaign(intCampaignID);
        this.dlCampaign.DataBind();
    }
}
