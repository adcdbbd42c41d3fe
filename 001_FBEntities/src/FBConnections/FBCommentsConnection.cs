/*
 * Comments connection: sets its type tag to "comments" and starts with an empty list of FBComment
 * items.
 */
using System.Collections.Generic;
using FBEntities.FBObjects;

namespace FBEntities.FBConnections
{
    public class FBCommentsConnection : FBConnection
    {
        public List<FBComment> data;

        public FBCommentsConnection()
        {
            type = "comments";
            data = new List<FBComment>();
        }
    }
}
