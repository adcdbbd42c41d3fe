/*
 * Represents a user profile whose public fields are filled by FBParseUtilities.Parse and whose
 * related lists load lazily. Each connection property creates its object on first read and calls
 * ParseCached with the person's id while that object's Parsed is false; Picture is only built from
 * the id. Parse() reads the profile through FBCache and passes it to Parse(JObject), which sets
 * Parsed and raises Updated. Update and UpdateStatus set FBCache.BlockNextCache before reloading.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects.User
{
    public class FBPerson : IFBUpdatable
    {
        /// <summary>
        /// Parse(JObject) sets this to true on every call, even when the object is null. The parser
        /// does not handle bool fields, so JSON cannot clear it.
        /// </summary>
        public bool Parsed = false;

        public string id;
        public string name;
        public string first_name;
        public string last_name;
        public string link;

        public string about;        
        /// <summary>
        /// DateTime? is neither DateTime nor an IFBObject type, so the parser leaves birthday as it
        /// is whatever the JSON holds.
        /// </summary>
        public DateTime? birthday;
        public List<FBWork> work;
        public List<FBEducation> education;        
        public FBPerson significant_other;
        public string email;
        public FBObject hometown;
        public FBObject location;
        public string gender;
        /// <summary>
        /// Plain arrays have no generic arguments and no IFBObject interface, so the parser never
        /// fills interested_in or meeting_for.
        /// </summary>
        public string[] interested_in;
        public string[] meeting_for;
        public string relationship_status;
        public string religion;
        public string political;
        public string website;
        public string bio;
        public string quotes;
        /// <summary>
        /// A JSON number with a fraction is rounded by Convert, so 5.5 becomes 6.
        /// </summary>
        public int timezone;
        /// <summary>
        /// bool is not handled by the parser, so verified keeps its current value, which is false
        /// for a new person.
        /// </summary>
        public bool verified;
        public DateTime updated_time;

        /// <summary>
        /// Non-public, so the reflection parser skips them; only the properties below and
        /// UpdateStatus set them.
        /// </summary>
        protected FBConnections.User.FBHome home;
        protected FBConnections.User.FBFeed feed;
        protected FBConnections.User.FBTagged tagged;
        protected FBConnections.User.FBPosts posts;
        protected FBConnections.User.FBPicture picture;
        protected FBConnections.User.FBFriends friends;
        protected FBConnections.User.FBActivities activities;        
        protected FBConnections.User.FBInterests interests;
        protected FBConnections.User.FBMusic music;
        protected FBConnections.User.FBBooks books;
        protected FBConnections.User.FBMovies movies;
        protected FBConnections.User.FBTelevision television;
        protected FBConnections.User.FBLikes likes;
        protected FBConnections.User.FBPhotos photos;
        protected FBConnections.User.FBAlbums albums;
        protected FBConnections.User.FBStatuses statuses;
        protected FBConnections.User.FBLinks links;
        protected FBConnections.User.FBNotes notes;
        protected FBConnections.User.FBEvents events;
        protected FBConnections.User.FBInbox inbox;
        /// <summary>
        /// Public, unlike the other connection fields, so the reflection parser also visits it
        /// under the JSON key outbox.
        /// </summary>
        public FBConnections.User.FBInbox outbox;

        /// <summary>
        /// If id is empty or the cache returns nothing, the person comes back unparsed with only id
        /// set.
        /// </summary>
        public static FBPerson GetPersonFromId(string id)
        {
            FBPerson p = new FBPerson();
            p.id = id;
            p.Parse();
            return p;
        }        

        /// <summary>
        /// This is the pattern for the connection properties below. ParseCached(id) runs on each
        /// read while the object's Parsed is false, and it uses whatever id holds at that moment.
        /// </summary>
        public new FBConnections.User.FBHome Home
        {
            get
            {
                if (home == null)
                    home = new FBConnections.User.FBHome();
                if (!home.Parsed)
                    home.ParseCached(id);
                return home;
            }
            protected set
            {
                home = value;
            }
        }

        public new FBConnections.User.FBFeed Feed
        {
            get
            {
                if (feed == null)
                    feed = new FBConnections.User.FBFeed(); 
                if (!feed.Parsed)
                    feed.ParseCached(id);
                return feed;
            }
            protected set
            {
                feed = value;
            }
        }

        public new FBConnections.User.FBTagged Tagged
        {
            get
            {
                if (tagged == null)
                    tagged = new FBConnections.User.FBTagged();
                if (!tagged.Parsed)
                    tagged.ParseCached(id);
                return tagged;
            }
            protected set
            {
                tagged = value;
            }
        }

        public new FBConnections.User.FBPosts Posts
        {
            get
            {
                if (posts == null)
                    posts = new FBConnections.User.FBPosts();
                if (!posts.Parsed)
                    posts.ParseCached(id);
                return posts;
            }
            protected set
            {
                posts = value;
            }
        }

        /// <summary>
        /// Built from the id held at first read and not parsed here. Changing id afterwards does
        /// not rebuild it.
        /// </summary>
        public FBConnections.User.FBPicture Picture
        {
            get
            {
                if (picture == null)
                    picture = new FBConnections.User.FBPicture(id);
                return picture;
            }
            protected set
            {
                picture = value;
            }
        }

        public FBConnections.User.FBFriends Friends
        {
            get
            {
                if (friends == null)
                    friends = new FBConnections.User.FBFriends();
                if (!friends.Parsed)
                    friends.ParseCached(id);
                return friends;
            }
            protected set
            {
                friends = value;
            }
        }

        public FBConnections.User.FBActivities Activities
        {
            get
            {
                if (activities == null)
                    activities = new FBConnections.User.FBActivities();
                if (!activities.Parsed)
                    activities.ParseCached(id);
                return activities;
            }
            protected set
            {
                activities = value;
            }
        }        

        public FBConnections.User.FBInterests Interests
        {
            get
            {
                if (interests == null)
                    interests = new FBConnections.User.FBInterests();
                if (!interests.Parsed)
                    interests.ParseCached(id);
                return interests;
            }
            protected set
            {
                interests = value;
            }
        }

        public FBConnections.User.FBMusic Music
        {
            get
            {
                if (music == null)
                    music = new FBConnections.User.FBMusic();
                if (!music.Parsed)
                    music.ParseCached(id);
                return music;
            }
            protected set
            {
                music = value;
            }
        }

        public FBConnections.User.FBBooks Books
        {
            get
            {
                if (books == null)
                    books = new FBConnections.User.FBBooks();
                if (!books.Parsed)
                    books.ParseCached(id);
                return books;
            }
            protected set
            {
                books = value;
            }
        }

        public FBConnections.User.FBMovies Movies
        {
            get
            {
                if (movies == null)
                    movies = new FBConnections.User.FBMovies();
                if (!movies.Parsed)
                    movies.ParseCached(id);
                return movies;
            }
            protected set
            {
                movies = value;
            }
        }

        public FBConnections.User.FBTelevision Television
        {
            get
            {
                if (television == null)
                    television = new FBConnections.User.FBTelevision();
                if (!television.Parsed)
                    television.ParseCached(id);
                return television;
            }
            protected set
            {
                television = value;
            }
        }

        public FBConnections.User.FBLikes Likes
        {
            get
            {
                if (likes == null)
                    likes = new FBConnections.User.FBLikes();
                if (!likes.Parsed)
                    likes.ParseCached(id);
                return likes;
            }
            protected set
            {
                likes = value;
            }
        }

        public FBConnections.User.FBPhotos Photos
        {
            get
            {
                if (photos == null)
                    photos = new FBConnections.User.FBPhotos();
                if (!photos.Parsed)
                    photos.ParseCached(id);
                return photos;
            }
            protected set
            {
                photos = value;
            }
        }

        public FBConnections.User.FBAlbums Albums
        {
            get
            {
                if (albums == null)
                    albums = new FBConnections.User.FBAlbums();
                if (!albums.Parsed)
                    albums.ParseCached(id);
                return albums;
            }
            protected set
            {
                albums = value;
            }
        }

        public FBConnections.User.FBStatuses Statuses
        {
            get
            {
                if (statuses == null)
                    statuses = new FBConnections.User.FBStatuses();
                if (!statuses.Parsed)
                    statuses.ParseCached(id);
                return statuses;
            }
            protected set
            {
                statuses = value;
            }
        }

         public FBConnections.User.FBLinks Links
         {
             get
             {
                 if (links == null)
                     links = new FBConnections.User.FBLinks();
                 if (!links.Parsed)
                     links.ParseCached(id);
                 return links;
             }
             protected set
             {
                 links = value;
             }
         }

         public FBConnections.User.FBNotes Notes
         {
             get
             {
                 if (notes == null)
                     notes = new FBConnections.User.FBNotes();
                 if (!notes.Parsed)
                     notes.ParseCached(id);
                 return notes;
             }
             protected set
             {
                 notes = value;
             }
         }

         public FBConnections.User.FBEvents Events
         {
             get
             {
                 if (events == null)
                     events = new FBConnections.User.FBEvents();
                 if (!events.Parsed)
                     events.ParseCached(id);
                 return events;
             }
             protected set
             {
                 events = value;
             }
         }

         public FBConnections.User.FBInbox Inbox
         {
             get
             {
                 if (inbox == null)
                     inbox = new FBConnections.User.FBInbox();
                 if (!inbox.Parsed)
                     inbox.ParseCached(id);
                 return inbox;
             }
             protected set
             {
                 inbox = value;
             }
         }

         public FBConnections.User.FBInbox Outbox
         {
             get
             {
                 if (outbox == null)
                     outbox = new FBConnections.User.FBInbox();
                 if (!outbox.Parsed)
                     outbox.ParseCached(id);
                 return outbox;
             }
             protected set
             {
                 outbox = value;
             }
         }

         /// <summary>
         /// The lists are created before any parse because the parser refills list fields in place.
         /// </summary>
         public FBPerson()
         {
             Parsed = false;
             work = new System.Collections.Generic.List<FBWork>();
             education = new System.Collections.Generic.List<FBEducation>();
         }

         /// <summary>
         /// Parsed is set before the mapping runs. Updated is raised after every call, including a
         /// call with a null object that changes no field.
         /// </summary>
         public void Parse(JObject o)
         {
             Parsed = true;
             FBParseUtilities.Parse(o, this);
             if (Updated != null)
                 Updated(this, new EventArgs());
         }

        /// <summary>
        /// Does nothing when id is empty. Unlike FBPost.Parse(), the download goes through FBCache
        /// under the key person- plus id. An empty result changes nothing and raises no event.
        /// </summary>
        public new void Parse() //With Graph
        {
            if (string.IsNullOrEmpty(id))
                return;
            string url = "https://graph." + DALRATIAFacebook.Settings.Domain + ".com/" + id + "?" + FBParseUtilities.authKey;
            var ret = FBCache.GetJSON("person-" + id, url);
            if(!String.IsNullOrEmpty(ret)){
                JObject jObj = JObject.Parse(ret);
                Parse(jObj);
            }
        }

        /// <summary>
        /// Returns true whatever status.set replies. The statuses list is then cleared and reloaded
        /// with Parse rather than ParseCached, after BlockNextCache is set.
        /// </summary>
        public bool UpdateStatus(string status)
        {
            FBParseUtilities.PostTextREST(id, "status.set", new string[] { "status", status });
            FBCache.BlockNextCache = true;
            // statuses is used directly, not through the Statuses property, so it is created here
            // if the statuses list was never read.
            if (statuses == null)
                statuses = new FBConnections.User.FBStatuses();
            statuses.data.Clear();
            statuses.Parse(id);
            if (Updated != null)
                Updated(this, new EventArgs());
            return true;
        }        

        /// <summary>
        /// Sets BlockNextCache before Parse. The flag is false afterwards whether or not anything
        /// reset it during Parse, so it does not stay set for later callers.
        /// </summary>
        public void Update()
        {
            FBCache.BlockNextCache = true;
            Parse();
            if (FBCache.BlockNextCache)
                FBCache.BlockNextCache = false;
        }

        /// <summary>
        /// Raised by Parse(JObject) after each mapping and by UpdateStatus after the reload.
        /// </summary>
        public event UpdateEventHandler Updated;
    }
}
