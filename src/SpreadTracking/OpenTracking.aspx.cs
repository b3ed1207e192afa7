using System;
using System.Web;

// The open pixel of a campaign mail: OpenTracking.aspx?subid=<s>&camid=<c> answers a 1x1 image.
public class OpenTracking : System.Web.UI.Page
{
	static readonly byte[] pixel = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7");

	protected void Page_Load(object sender, EventArgs e) {
		int subid, camid;
		if (int.TryParse(Request.QueryString["subid"], out subid) && int.TryParse(Request.QueryString["camid"], out camid)) {
			Spread.Data.TrackingDB.boolOpened(camid, subid);
			// Kept for Application_End, which writes it to a file when the site stops.
			Application.Lock();
			Application["openTrackingContent"] = Convert.ToString(Application["openTrackingContent"]) + DateTime.Now.ToString("s") + "\t" + subid + "\t" + camid + "\r\n";
			Application.UnLock();
		}
		Response.ContentType = "image/gif";
		Response.BinaryWrite(pixel);
	}
}
