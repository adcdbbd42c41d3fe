/*
 * Holds one notification record whose public fields FBParseUtilities.Parse fills by matching each
 * field name to a JSON key. MarkAsRead sends notification_id to the REST notifications.markRead
 * method and discards the true or false result.
 */
using System;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects
{
    public class FBNotificationListObject : IFBObject
    {
        public string notification_id;
        public long sender_id;
        public long recipient_id;
        public DateTime created_time;
        public DateTime updated_time;
        public string title_html;
        public string title_text;
        public string body_html;
        public string body_text;
        public string href;
        public long app_id;
        public int is_unread;
        public int is_hidden;
        public string object_id;
        public string object_type;

        public void Parse(JObject text)
        {
            FBParseUtilities.Parse(text, this);
        }

        public void MarkAsRead()
        {
            FBParseUtilities.MarkAsReadREST(notification_id);
        }

    }
}
