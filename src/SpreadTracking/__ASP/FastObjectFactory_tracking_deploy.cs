/*
 * Supplies a static factory method that builds the application's global class; the private
 * constructor keeps the factory itself from being instantiated.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.Profile;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace __ASP
{
	using System.Security;
	
	internal class FastObjectFactory_tracking_deploy
	{
		
		private FastObjectFactory_tracking_deploy()
		{
		}
		
		public static object Create_ASP_global_asax()
		{
			// Each call returns a new instance.
			return new ASP.global_asax();
		}
	
	}
}
