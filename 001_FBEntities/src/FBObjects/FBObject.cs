/*
 * Base entity with a numeric id and a name, filled from a JSON object by reflection. GetType() is
 * the runtime type, so Parse walks the public fields of any subclass as well. A field is set only
 * when its JSON value is present and not JSON null, and only when the field is a long or a string.
 * Fields of any other type keep their prior values.
 */
using System;
using System.Reflection;
using FBEntities;
using Newtonsoft.Json.Linq;

namespace FBEntities.FBObjects
{
    public class FBObject : IFBObject
    {
        public long id;
        public String name;
        public void Parse(JObject o)
        {
            FieldInfo[] fields = GetType().GetFields();
            foreach (FieldInfo info in fields)
            {
                if (o[info.Name] == null) continue;
                if (o[info.Name].Type == JTokenType.Null) continue;
                if (info.FieldType.Equals(typeof(Int64)))
                {
                	// Ids may arrive as JSON strings: "123" is parsed to 123, and an empty string
                	// leaves the field unchanged. Numeric tokens are cast directly.
                	switch (o[info.Name].Type)
                	{
                		case JTokenType.String:
                			if (!String.IsNullOrEmpty((String) o[info.Name]))
                				info.SetValue(this, Int64.Parse((String) o[info.Name]));
                			break;
                		default:
                			info.SetValue(this, (Int64) o[info.Name]);
                			break;
                	}
                	continue;
                }
                if (info.FieldType.Equals(typeof(String)))
                {
                    info.SetValue(this, (String)o[info.Name]);
                    continue;
                }
            }
        }
    }
}
