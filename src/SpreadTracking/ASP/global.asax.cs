using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.Profile;
using System.Web.RegularExpressions;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ASP
{
	[System.Runtime.CompilerServices.CompilerGlobalScope]
	public class global_asax : System.Web.HttpApplication
	{
		static bool __initialized;
		
		public void Application_Start(object sender, EventArgs e) {
		}
		
		public void Application_End(object sender, EventArgs e) {
			try {
				// Mono has no Server in Application_End (no request) and maps no path then; the folder is
				// found from the application's own path.
				string directory = System.Web.HttpRuntime.AppDomainAppPath + ConfigurationManager.AppSettings["SpreadTemp"];
				// Appending is on, so an existing file with the same name is extended rather than
				// replaced.
				My.MyProject.Computer.FileSystem.WriteAllText(directory + "onStop-URL" + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day + DateTime.Now.Hour + DateTime.Now.Minute + DateTime.Now.Second + DateTime.Now.Millisecond + ".txt", Conversions.ToString(Application["urlTrackingContent"]), true);
				My.MyProject.Computer.FileSystem.WriteAllText(directory + "onStop-Open" + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day + DateTime.Now.Hour + DateTime.Now.Minute + DateTime.Now.Second + DateTime.Now.Millisecond + ".txt", Conversions.ToString(Application["openTrackingContent"]), true);
			} catch (Exception ex) {
				// A server has no one to answer a message box, so the error goes to the trace.
				System.Diagnostics.Trace.TraceError("Error occur. Find the file from C:\\");
	            // If saving to the configured folder fails, the same data is written under the C:
	            // drive root instead.
	            My.MyProject.Computer.FileSystem.WriteAllText("C:\\ERROR-OnStop-URl" + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day + DateTime.Now.Hour + DateTime.Now.Minute +  DateTime.Now.Second + DateTime.Now.Millisecond + ".txt", Conversions.ToString(Application["urlTrackingContent"]), true);
	            My.MyProject.Computer.FileSystem.WriteAllText("C:\\ERROR-OnStop-URl" + DateTime.Now.Year + DateTime.Now.Month + DateTime.Now.Day + DateTime.Now.Hour + DateTime.Now.Minute + DateTime.Now.Second + DateTime.Now.Millisecond + ".txt", Conversions.ToString(Application["openTrackingContent"]), true);
			}
		}
		
		public void Application_Error(object sender, EventArgs e) {
		}
		
		public void Session_Start(object sender, EventArgs e) {
		}
		
		public void Session_End(object sender, EventArgs e) {
		}
		
		protected void Application_BeginRequest(object sender, EventArgs e) {
			HttpContext mycontext = HttpContext.Current;
			string path = mycontext.Request.Path;
			// Put all Q. Strings from current url into url path
            if (!(mycontext.Request.QueryString.ToString() == "")) {
                path = path + "?" + mycontext.Request.QueryString.ToString();
			}
			
			// send the new NEW url path to the rewrite path function
			mycontext.RewritePath(this.DecodeFriendlyURL(path));
		}
		
		// the decodefriendltURL takes the URL and split it into two parts:
		// PRE and POST
		// then it decodes the POST part and reconstruct the entire URL with the PRE and the
		// decoded part. All In One URl!!!
		private string DecodeFriendlyURL(string OldPath) {
			string tempReturn = OldPath;
			
			// only execute the below if OldPath contains /t.aspx/
			if (OldPath.ToLower().Contains("/t.aspx/")){
				try {
					string[] cutup = OldPath.Split('/');
					int offset = 0;


					// offset is 0 when the first segment is exactly "t.aspx" (case-sensitive) and 1
					// otherwise, shifting every index by one for a leading application segment.
					// For "/t.aspx/s/12/c/7/x", the split gives ["", "t.aspx", "s", "12", "c",
					// "7", "x"], so subid is 12, camid is 7 and type is "x".
					offset = cutup[1] == "t.aspx" ? 0 : 1;
					long camid = Conversions.ToLong(cutup[5 + offset]);
					long subid = Conversions.ToLong(cutup[3 + offset]);
					string type = cutup[6 + offset];
					
					string cutlink = "gjf34e";
					string removelink;
					if (type.ToLower().Contains(cutlink)) {
						// The target begins one character past "camid/<camid>" to skip the slash,
						// so everything after it, including any appended query string, becomes the
						// link.
						removelink = OldPath.Substring(OldPath.IndexOf("camid/" + camid) + ("camid/" + camid).Length + 1);
						removelink = removelink.Replace(cutlink, "://");
					} else {
						removelink = OldPath.Substring(OldPath.IndexOf("camid/" + camid) + ("camid/" + camid).Length + 1);
						removelink = "http://" + removelink;
					}
					// The link is URL-encoded so its own ? and & characters stay inside the url
					// parameter.
					tempReturn = "~/tracking.aspx?subid=" + subid + "&camid=" + camid + "&url=" + Server.UrlEncode(removelink);
				} catch (Exception ex) {
					// A short path or a non-numeric id lands here; the request then goes on
					// unrewritten.
					System.Diagnostics.EventLog.WriteEntry("Spread Track", ex.Message + "\r\n" + ex.StackTrace, System.Diagnostics.EventLogEntryType.Error);
					tempReturn = OldPath;
				}
			}

			return tempReturn;
		}

		public global_asax() {
			if (!__initialized) {
				__initialized = true;
			}
		}
		
		protected DefaultProfile Profile {
			get {
				return ((DefaultProfile)(this.Context.Profile));
			}
		}
	}
}
