/*
 * Holds an event's id, name, start and end times, location and reply status, filled from JSON by
 * the shared parse helper.
 */
using System;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects {
	public class FBEvent : IFBObject {
		public string id;
		public string name;
		public DateTime start_time;
		public DateTime end_time;
		public string location;
		public string rsvp_status;
		public void Parse(Newtonsoft.Json.Linq.JObject text) {
			FBParseUtilities.Parse(text, this);
		}
	}
}
