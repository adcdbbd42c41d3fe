/*
 * Names the three HTTP methods available for requests: GET, POST and DELETE.
 */
using Newtonsoft.Json.Linq;
using FBEntities.FBObjects;

namespace FBEntities
{
	public enum HttpVerb
	{
		GET,
		POST,
		DELETE
	}
}
