/*
 * Holds one interest's name, category and id, filled from a JSON object by the shared parse
 * helper.
 */
using Newtonsoft.Json.Linq;
using FBEntities.FBObjects;
using FBEntities;

namespace FBEntities.FBObjects.User
{
	public class FBInterest : IFBObject
	{
		public string name;
		public string category;
		public string id;
		public void Parse(JObject text)
		{
			FBParseUtilities.Parse(text, this);
		}

	}
}
