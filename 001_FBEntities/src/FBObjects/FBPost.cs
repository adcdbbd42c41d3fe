/*
 * Models a post and the people shapes nested in it, all filled by FBParseUtilities.Parse through
 * matching public field names. Parse() downloads the post's Graph JSON directly. Like and
 * AddComment first send a REST call and then reload through updatePost, which reads via FBCache
 * with BlockNextCache set. Comments and PeopleWhoLiked are created on first read and parsed with
 * the post id while not yet Parsed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects
{
    public class FBPost : IFBUpdatable
    {
        public string type;
        public string id;
        public FBFrom from;
        public FBTo to;
        public string message;
        public string picture;
        public string link; //external url
        public string name;
        public string icon;
        public string caption;
        public string source;
        public string description;
        public string attribution;        
        public DateTime created_time;
        public DateTime updated_time;
        public int likes;

        public FBComments comments;
        /// <summary>
        /// Created in the constructor because the list parser clears and refills an existing list
        /// rather than creating one.
        /// </summary>
        public List<FBAction> actions;

        /// <summary>
        /// These are not public, so the reflection parser never touches them. Only the properties,
        /// AddComment and updatePost set them.
        /// </summary>
        protected FBEntities.FBConnections.FBLikesConnection peopleWhoLiked;
        protected FBEntities.FBConnections.FBCommentsConnection commentsConnection;

        public FBPost()
        {
            actions = new List<FBAction>();
        }

        public new FBEntities.FBConnections.FBCommentsConnection Comments
        {
            get
            {
                if (commentsConnection == null)
                    commentsConnection = new FBEntities.FBConnections.FBCommentsConnection();
                if (!commentsConnection.Parsed)
                    commentsConnection.Parse(id);
                return commentsConnection;
            }
            protected set
            {
                commentsConnection = value;
            }
        }

        public FBEntities.FBConnections.FBLikesConnection PeopleWhoLiked
        {
            get
            {
                if (peopleWhoLiked == null)
                    peopleWhoLiked = new FBEntities.FBConnections.FBLikesConnection();
                // Set on every read of this property, before the Parsed check, whether or not a
                // parse follows.
                FBCache.BlockNextCache = true;
                if (!peopleWhoLiked.Parsed)
                    peopleWhoLiked.Parse(id);
                return peopleWhoLiked;
            }
            protected set
            {
                peopleWhoLiked = value;
            }
        }

        public void Parse(JObject text)
        {
            FBParseUtilities.Parse(text, this);
        }

        /// <summary>
        /// Does nothing when id is empty. Otherwise it fetches through WebDownloader rather than
        /// FBCache, with authKey appended as the query string.
        /// </summary>
        public void Parse() //With Graph
        {
            if (string.IsNullOrEmpty(id))
                return;
            string url = "https://graph." + DALRATIAFacebook.Settings.Domain + ".com/" + id + "?" + FBParseUtilities.authKey;
            var doc = JObject.Parse(WebDownloader.DownloadJSON(url));
            Parse(doc);
        }

        /// <summary>
        /// Returns false, without raising Updated, if the REST reply holds OAuthException or the
        /// reload gets no JSON.
        /// </summary>
        public bool Like(bool remove)
        {
            if (!FBParseUtilities.LikeREST(id, remove))
                return false;

            if (!updatePost())
                return false;

            if (Updated != null)
                Updated(this, new EventArgs());
            return true;
        }

        public FBComment AddComment(string comment)
        {
            // A failed comment returns null, with no reload and no Updated.
            string resp = FBParseUtilities.PostTextREST(id, "stream.addComment", new string[] { "comment", comment });
            if (String.IsNullOrEmpty(resp) || FBParseUtilities.HasError(resp))
                return null;
            //to display properly comments, reload everything, and ignore cache
            updatePost();
            FBCache.BlockNextCache = true;
            // commentsConnection is recreated by updatePost; if updatePost returned false and
            // comments were never read before, it is created here.
            if (commentsConnection == null)
                commentsConnection = new FBEntities.FBConnections.FBCommentsConnection();
            commentsConnection.Parse(id);

            if (Updated != null)
                Updated(this, new EventArgs());
            // Returns the last item of the reloaded list, or null when that list is missing or
            // empty even though the post was accepted.
            if (commentsConnection.data == null || commentsConnection.data.Count == 0)
                return null;
            return commentsConnection.data.Last();
        }

        /// <summary>
        /// On a non-empty reply, actions and both connection objects are replaced before parsing,
        /// so lists loaded earlier are dropped. On an empty reply nothing is replaced.
        /// </summary>
        private bool updatePost()
        {
            string url = "https://graph." + DALRATIAFacebook.Settings.Domain + ".com/" + id + "?" + FBParseUtilities.authKey;
            FBCache.BlockNextCache = true;
            var ret = FBCache.GetJSON(id, url, false);
            if (String.IsNullOrEmpty(ret))
                return false;
            JObject doc = JObject.Parse(ret);
            actions = new List<FBAction>();
            peopleWhoLiked = new FBConnections.FBLikesConnection();
            commentsConnection = new FBConnections.FBCommentsConnection();            
            Parse(doc);
            return true;
        }

        public event UpdateEventHandler Updated;
    }

    public class FBProxyPerson : IFBObject
    {
        public string id;
        public string category;
        public string name;
        public FBEntities.FBConnections.User.FBPicture Picture;

        /// <summary>
        /// Picture is built after parsing so it uses the id just read; this overwrites whatever the
        /// parser left in that field.
        /// </summary>
        public void Parse(JObject text)
        {
            FBParseUtilities.Parse(text, this);
            Picture = new FBConnections.User.FBPicture(id);
        }

        /// <summary>
        /// Only id is copied, so the person has no other data until its Parse() is called.
        /// </summary>
        public FBEntities.FBObjects.User.FBPerson ToPerson()
        {
            return new FBEntities.FBObjects.User.FBPerson() { id = this.id };
        }
    }

    public class FBFrom : FBProxyPerson
    {
    }

    public class FBTo : IFBObject
    {
        public List<FBProxyPerson> data;

        public FBTo()
        {
            data = new List<FBProxyPerson>();
        }

        public void Parse(JObject text)
        {
            FBParseUtilities.Parse(text, this);
        }
    }
}
