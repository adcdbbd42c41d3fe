/*
 * Likes connection: sets its type tag to "likes" and starts with an empty list of FBObject items.
 */
using System.Collections.Generic;
using FBEntities.FBObjects;

namespace FBEntities.FBConnections
{
    public class FBLikesConnection : FBConnection
    {
        public List<FBObject> data;

        public FBLikesConnection()
        {
            type = "likes";
            data = new List<FBObject>();
        }
    }
}
