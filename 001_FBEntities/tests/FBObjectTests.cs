/*
 * Checks FBObject.Parse: a numeric string id becomes a long and the name is copied, a second parse
 * with an empty id and a null name leaves both values unchanged, and a non-numeric id throws
 * FormatException.
 */
using System;
using FBEntities.FBObjects;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FBEntities.Tests
{
	public class FBObjectTests
	{
		[Fact]
		public void ParseReadsANumericStringIntoALongAndLeavesEmptyOrNullValues()
		{
			FBObject fbObject = new FBObject();
			fbObject.Parse(JObject.Parse("{\"id\":\"10150146071791729\",\"name\":\"Page\"}"));
			Assert.Equal(10150146071791729L, fbObject.id);
			Assert.Equal("Page", fbObject.name);

			fbObject.Parse(JObject.Parse("{\"id\":\"\",\"name\":null}"));
			Assert.Equal(10150146071791729L, fbObject.id);
			Assert.Equal("Page", fbObject.name);
		}

		[Fact]
		public void ParseThrowsOnANonNumericId()
		{
			Assert.Throws<FormatException>(() => new FBObject().Parse(JObject.Parse("{\"id\":\"abc\"}")));
		}
	}
}
