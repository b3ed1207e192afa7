using System;
using System.Web;

// The click redirect: global.asax rewrites /t.aspx/subid/<s>/camid/<c>/<url> to this page.
public class tracking : System.Web.UI.Page
{
	protected void Page_Load(object sender, EventArgs e) {
		int subid, camid;
		string url = Request.QueryString["url"];
		if (string.IsNullOrEmpty(url) || !int.TryParse(Request.QueryString["subid"], out subid) || !int.TryParse(Request.QueryString["camid"], out camid)) {
			Response.StatusCode = 404;
			return;
		}
		Spread.Data.TrackingDB.boolClicked(camid, subid, url);
		// Kept for Application_End, which writes it to a file when the site stops.
		Application.Lock();
		Application["urlTrackingContent"] = Convert.ToString(Application["urlTrackingContent"]) + DateTime.Now.ToString("s") + "\t" + subid + "\t" + camid + "\t" + url + "\r\n";
		Application.UnLock();
		Response.Redirect(url);
	}
}
