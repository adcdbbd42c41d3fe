/*
 * Holds one note: its id, author, subject, message, icon, creation and update times, and comments.
 * Parse hands the JSON object and this instance to the shared FBParseUtilities parser.
 */
using System;
using FBEntities.FBConnections;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects
{
    public class FBNote : IFBObject
    {
        public String id;
        public FBFrom from;
        public String subject;
        public String message;
        public String icon ;
        public DateTime created_time;
        public DateTime updated_time;

        // Connections

        public FBComments comments;

        /// <summary>
        /// FBParseUtilities receives this instance as its target, so the fields it sets are those
        /// declared on FBNote.
        /// </summary>
        public void Parse(JObject text)
        {
            FBParseUtilities.Parse(text, this);
        }
    }
}
