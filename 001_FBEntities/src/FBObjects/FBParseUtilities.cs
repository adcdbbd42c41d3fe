/*
 * Gives the entity classes a shared reflection mapper and a set of request helpers. The mapper
 * copies JSON values into public fields by name. The helpers call either the Graph endpoints or
 * the REST method endpoint through WebDownloader. Every helper takes its access token from the
 * static authKey, so authKey must be set before any of them runs. Parse offers each present key to
 * testPrims, then testObjs, then testArrays, and the first one that accepts the field type writes
 * it. Nested objects and list elements are built with Activator and filled through their own
 * Parse.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects
{
    public static class FBParseUtilities
    {
        private static string curDir;

        /// <summary>
        /// Placeholders: {0} is the domain, {1} the application id, and {2} the token returned by
        /// auth.createToken in getSessionKey.
        /// </summary>
        private static string sessionLoginUrl = "https://www.{0}.com/login.php?api_key={1}&v=1.0&auth_token={2}";
        /// <summary>
        /// Built once when the class initializes, from Settings.Domain. A later change to the
        /// domain reaches the Graph URLs, which are rebuilt on each call, but not this REST base.
        /// </summary>
        private static string restApiUrl = "https://api." + DALRATIAFacebook.Settings.Domain + ".com/method";

        /// <summary>
        /// Expected as query text of the form name=value. The helpers here use the part after the
        /// last '=' as the token, so access_token=abc gives abc. FBPost and FBPerson append the
        /// whole string after '?' in Graph URLs.
        /// </summary>
        public static string authKey;
        /// <summary>
        /// Once this is non-empty, getSessionKey returns it without making any request. Set it to
        /// null or empty to force a new session.
        /// </summary>
        public static string sessionKey;

        public static string CurDir
        {
            get
            {
                // Resolves the folder of the executing assembly's first module on the first read
                // and keeps it for later reads.
                if (string.IsNullOrEmpty(curDir))
                    curDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().
                        GetModules()[0].FullyQualifiedName);
                return curDir;
            }
        }

        /// <summary>
        /// Case-insensitive substring test, so any reply containing error, Error or errors counts
        /// as a failure. A null reply throws.
        /// </summary>
        public static bool HasError(string resp)
        {
            return resp.ToLower().Contains("error");
        }

        public static string getSessionKey()
        {
            if (!string.IsNullOrEmpty(sessionKey))
                return sessionKey;

            //get auth token
            string url = "/auth.createToken";
            string access_token = authKey.Split('=').Last();

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key
                {"format", "JSON" }
            };

            // The reply text is used whole as the auth token; it is not parsed.
            string authToken = WebDownloader.MakeRequest(new Uri(restApiUrl + url), HttpVerb.GET, parameters);

            // The login page is requested with that token between the createToken call and the
            // getSession call.
            string response = WebDownloader.DownloadHTML(String.Format(sessionLoginUrl, DALRATIAFacebook.Settings.Domain, DALRATIAFacebook.Settings.appId, authToken));

            // The same dictionary still holds access_token and format, so getSession receives all
            // three parameters.
            parameters.Add("auth_token", authToken);


            //get session
            url = "/auth.getSession";
            sessionKey = WebDownloader.MakeRequest(new Uri(restApiUrl + url), HttpVerb.GET, parameters);
            return sessionKey;
        }

        public static bool Like(string id)
        {

            string access_token = authKey.Split('=').Last();

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
            };
            string url = string.Format("https://graph." + DALRATIAFacebook.Settings.Domain + ".com/{0}/likes", id);
            string text = WebDownloader.MakeRequest(new Uri(url), HttpVerb.POST, parameters);
            // Like LikeREST, this returns true when the reply has no "OAuthException".
            return !text.Contains("OAuthException");
        }

        /// <summary>
        /// Sends DELETE to the same likes edge as Like. The reply is not checked, so the caller
        /// gets no failure signal.
        /// </summary>
        public static void Unlike(string id)
        {
            string access_token = authKey.Split('=').Last();

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
            };
            string url = string.Format("https://graph." + DALRATIAFacebook.Settings.Domain + ".com/{0}/likes", id);
            WebDownloader.MakeRequest(new Uri(url), HttpVerb.DELETE, parameters);
        }

        /// <summary>
        /// type becomes the path segment after the id, so id 123 with type feed targets
        /// .../123/feed. text goes as message, and the reply is discarded.
        /// </summary>
        public static void PostText(string id, string type, string text)
        {
            string access_token = authKey.Split('=').Last();

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
                {"message", text } //message
            };
            string url = string.Format("https://graph." + DALRATIAFacebook.Settings.Domain + ".com/{0}/{1}", id, type);
            WebDownloader.MakeRequest(new Uri(url), HttpVerb.POST, parameters);
        }

        /// <summary>
        /// A negative value means absent: -1 adds nothing, while 0 adds "0". Dictionary.Add throws
        /// if the key is already present.
        /// </summary>
        internal static void AddOptionalParameter(IDictionary<string, string> dict, string key, long value)
        {
            if (value >= 0)
            {
                dict.Add(key, value.ToString());
            }
        }

        /// <summary>
        /// Null or empty strings are skipped, so an empty caption sends no message key.
        /// </summary>
        internal static void AddOptionalParameter(IDictionary<string, string> dict, string key, string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                dict.Add(key, value);
            }
        }

        /// <summary>
        /// The MIME type comes from the text after the last dot. Photo.PNG gives image/png and .gif
        /// gives image/gif. Anything else, including a path with no dot, is labelled image/jpeg.
        /// The upload, the Callback and the returned reply are all handled by
        /// WebDownloader.GetFileQueryResponse.
        /// </summary>
        public static string PostPictureGraph(string id, string filePath, string caption, Delegate Callback)
        {
            var parameters = new Dictionary<string, string>() {
                {"access_token", authKey.Split('=').Last() }
            };

            AddOptionalParameter(parameters, "message", caption);
            string mime = "image/";
            switch (filePath.Split('.').Last().ToLower())
            {
                case "png": mime += "png"; break;
                case "gif": mime += "gif"; break;
                default: mime += "jpeg"; break;
            }

            return WebDownloader.GetFileQueryResponse(parameters, new FileInfo(filePath), mime,
                string.Format("https://graph." + DALRATIAFacebook.Settings.Domain + ".com/{0}/photos", id), Callback);
        }

        /// <summary>
        /// remove picks stream.removeLike instead of stream.addLike. A true result only means the
        /// reply text lacks OAuthException.
        /// </summary>
        public static bool LikeREST(string id, bool remove)
        {
            string access_token = authKey.Split('=').Last();

            //URL will be in the form:
            //https://api.facebook.com/method/
            //stream.addLike?post_id=<POST_ID>&access_token=<ACCESS_TOKEN>
            //stream.removeLike?post_id=<POST_ID>&access_token=<ACCESS_TOKEN>

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
                {"post_id", id }
            };
            string method = "stream.addLike";
            if (remove)
                method = "stream.removeLike";

            string text = WebDownloader.MakeRequest(new Uri(String.Format("{0}/{1}", restApiUrl, method)), HttpVerb.GET, parameters);
            return !text.Contains("OAuthException");
        }

        /// <summary>
        /// Sends a single notification id as the value of notification_ids, using the same
        /// OAuthException test as LikeREST.
        /// </summary>
        public static bool MarkAsReadREST(string id)
        {
            string access_token = authKey.Split('=').Last();

            //URL will be in the form:
            //https://api.facebook.com/method/
            //notifications.markRead?notification_ids=<ID>&access_token=<ACCESS_TOKEN>

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
                {"notification_ids", id }
            };
            string method = "notifications.markRead";

            string text = WebDownloader.MakeRequest(new Uri(String.Format("{0}/{1}", restApiUrl, method)), HttpVerb.GET, parameters);
            return !text.Contains("OAuthException");
        }

        /// <summary>
        /// text needs at least two items: text[0] is the parameter name and text[1] its value, as
        /// in {"status", "hi"}. A name of access_token or post_id collides with the fixed keys, and
        /// the initializer throws ArgumentException. The raw reply is returned for the caller to
        /// check.
        /// </summary>
        public static string PostTextREST(string id, string method, string[] text)
        {
            string access_token = authKey.Split('=').Last();

            //URL will be in the form:
            //https://api.facebook.com/method/
            //stream.addLike?post_id=<POST_ID>&access_token=<ACCESS_TOKEN>
            //status.set?status=<STATUS_UPDATE>
            //stream.addComment?post_id=<POST_ID>&comment=<COMMENT_TEXT>&access_token=<ACCESS_TOKEN>

            var parameters = new Dictionary<string, string>() {
                {"access_token", access_token }, //auth key                
                {text[0], text[1]},
                {"post_id", id }
            };
            return WebDownloader.MakeRequest(new Uri(String.Format("{0}/{1}", restApiUrl, method)), HttpVerb.GET, parameters);
        }

        /// <summary>
        /// Walks the public fields of item's runtime type and matches each one to a key in o by
        /// exact name. A missing key resets int and long to 0, string to "", DateTime to its
        /// default and IFBObject-typed fields to null. Other types, such as lists, bool, arrays and
        /// nullables, keep what they held. A null o returns at once and leaves item untouched.
        /// </summary>
        public static void Parse(JObject o, object item)
        {
            if (o == null)
                return;
            foreach (var field in item.GetType().GetFields())
            {
                // A JSON null is a token rather than a C# null, so an explicit null value takes
                // the else branch.
                if (o[field.Name] == null)
                {
                    if (field.FieldType.Equals(typeof(int)))
                        field.SetValue(item, 0);
                    else if (field.FieldType.Equals(typeof(string)))
                        field.SetValue(item, "");
                    else if (field.FieldType.Equals(typeof(long)))
                        field.SetValue(item, 0);
                    else if (field.FieldType.Equals(typeof(DateTime)))
                        field.SetValue(item, default(DateTime));
                    else
                    {
                        var inters = field.FieldType.GetInterfaces();
                        if (inters.Count(i => i.Equals(typeof(IFBObject))) > 0)
                            field.SetValue(item, null);
                    }
                }
                else
                {
                    // A field accepted by an earlier test is not offered to the later ones. A type
                    // that no test accepts, such as bool or string[], is left unchanged even when
                    // its key exists.
                    if (testPrims(field, o, item)) continue;

                    if (testObjs(field, o, item)) continue;

                    if (testArrays(field, o, item)) continue;
                }
            }
        }

        /// <summary>
        /// Handles generic lists whose first type argument implements IFBObject. Clear and Add are
        /// invoked on the existing list, so the list must already exist, as the constructors here
        /// create it; its old items are dropped first. The JSON value must be an array, and every
        /// non-null element must be an object. Each element is built with a parameterless
        /// constructor and parsed before it is added.
        /// </summary>
        private static bool testArrays(System.Reflection.FieldInfo field, JObject o, object item)
        {
            if (field.FieldType.GetGenericArguments().Count() == 0) return false;
            var elementType = field.FieldType.GetGenericArguments()[0];
            var inters = elementType.GetInterfaces();

            if (inters.Count(i => i.Equals(typeof(IFBObject))) > 0)
            {
                var clearMethod = field.FieldType.GetMethod("Clear");
                clearMethod.Invoke(field.GetValue(item), null);
                var addMtd = field.FieldType.GetMethod("Add");
                var jArray = o[field.Name] as JArray;
                for (int i = 0; i < jArray.Count; i++)
                {
                    if (jArray[i].Type == JTokenType.Null) continue; //Ignore currently.
                    IFBObject ifbobj = (IFBObject)Activator.CreateInstance(elementType);
                    ifbobj.Parse((JObject)jArray[i]);
                    addMtd.Invoke(field.GetValue(item), new object[] { ifbobj });
                }
            }
            else return false;

            return true;
        }

        /// <summary>
        /// Handles DateTime fields and IFBObject-typed fields. A DateTime token that is neither an
        /// integer nor a string sets nothing, yet the method still returns true.
        /// </summary>
        private static bool testObjs(System.Reflection.FieldInfo field, JObject o, object item)
        {
            if (field.FieldType.Equals(typeof(DateTime)))
            {
                // Integer tokens are seconds added to the start of 1970, with an unspecified Kind;
                // 86400 gives midnight one day later.
                if (o[field.Name].Type == JTokenType.Integer)
                {
                    long longTime = (long)o[field.Name];
                    DateTime time1970 = new DateTime(1970, 1, 1);
                    time1970 = time1970.AddSeconds(longTime);
                    field.SetValue(item, time1970);
                }
                else if (o[field.Name].Type == JTokenType.String)
                {
                    // The text must be YYYY-MM-DDTHH:MM:SS followed by '+'. The offset digits are
                    // not read, so the time is kept as written without shifting. A string of any
                    // other shape, such as one ending in Z, leaves the groups empty, and int.Parse
                    // throws FormatException.
                    System.Text.RegularExpressions.Regex reg = new System.Text.RegularExpressions.Regex(@"(?<Year>[0-9]{4})-(?<Month>[0-9]{2})-(?<Day>[0-9]{2})T(?<Hour>[0-9]{2}):(?<Min>[0-9]{2}):(?<Sec>[0-9]{2})\+");
                    string str = (string)o[field.Name];
                    var m = reg.Match(str);
                    DateTime dt = new DateTime(int.Parse(m.Groups["Year"].Value), int.Parse(m.Groups["Month"].Value), int.Parse(m.Groups["Day"].Value),
                                                int.Parse(m.Groups["Hour"].Value), int.Parse(m.Groups["Min"].Value), int.Parse(m.Groups["Sec"].Value));
                    field.SetValue(item, dt);
                }
            }
            else
            {
                var inters = field.FieldType.GetInterfaces();
                // The nested type needs a parameterless constructor. A value that is not a JSON
                // object reaches its Parse as null.
                if (inters.Count(i => i.Equals(typeof(IFBObject))) > 0) //parse the object
                {
                    IFBObject ifbobj = (IFBObject)Activator.CreateInstance(field.FieldType);
                    JObject subobj = o[field.Name] as JObject;
                    ifbobj.Parse(subobj);
                    field.SetValue(item, ifbobj);
                }
                else return false;
            }
            return true;
        }

        private static bool testPrims(System.Reflection.FieldInfo field, JObject o, object item)
        {
            if (field.FieldType.Equals(typeof(int)))
            {
                field.SetValue(item, getJSONObject(o[field.Name], typeof(int)));
            }
            else if (field.FieldType.Equals(typeof(string)))
            {
                field.SetValue(item, getJSONObject(o[field.Name], typeof(string)));
            }
            else if (field.FieldType.Equals(typeof(long)))
            {
                field.SetValue(item, getJSONObject(o[field.Name], typeof(long)));
            }
            else return false;

            return true;
        }

        /// <summary>
        /// Reads Float tokens as float, Integer as long and String as string. Any other token kind,
        /// such as Boolean or Null, gives the type's default, so true in a string field yields null
        /// while a missing key yields "". Other values go through Convert.ChangeType with the
        /// current culture: Integer 5 becomes 5 for an int field or "5" for a string field, Float
        /// 1.5 rounds to 2 for an int, and "abc" for an int throws FormatException.
        /// </summary>
        private static object getJSONObject(JToken jToken, Type type)
        {
            object obj = null;
            switch (jToken.Type)
            {
                case JTokenType.Float:
                    {
                        float val = (float)jToken;
                        obj = val;
                        break;
                    }
                case JTokenType.Integer:
                    {
                        long val = (long)jToken;
                        obj = val;
                        break;
                    }
                case JTokenType.String:
                    {
                        string val = (string)jToken;
                        obj = val;
                        break;
                    }
            }

            if (!type.IsInstanceOfType(obj))
            {
                if (obj != null)
                    return Convert.ChangeType(obj, type, System.Globalization.CultureInfo.CurrentCulture);
                else
                    return type.IsValueType ? Activator.CreateInstance(type) : null;
            }
            else return obj;
        }


        private static void testConnection(System.Reflection.FieldInfo field, JObject o, object item)
        {
            var inters = field.FieldType.GetInterfaces();
            if (inters.Count(i => i.Equals(typeof(FBConnections.IFBConnection))) > 0)
            {
                FBConnections.IFBConnection ic = (FBConnections.IFBConnection)Activator.CreateInstance(field.FieldType);
                if (o["id"] != null)
                    ic.Parse((string)o["id"]);
                field.SetValue(item, ic);
            }
        }
    }
}
