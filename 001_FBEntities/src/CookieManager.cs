using System.Net;

namespace ZalveLor
{
	/// <summary>
	/// Carries the cookies of one session from call to call: the cookies it holds are sent with
	/// each request, and those a response sets are kept for the next.
	/// </summary>
	public class CookieManager
	{
		private readonly CookieContainer cookies = new CookieContainer();

		public void PublishCookies(HttpWebRequest request)
		{
			request.CookieContainer = new CookieContainer();
			request.CookieContainer.Add(cookies.GetCookies(request.RequestUri));
		}

		public void StoreCookies(HttpWebResponse response)
		{
			cookies.Add(response.Cookies);
		}
	}
}
