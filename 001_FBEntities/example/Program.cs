using System;
using FBEntities;
using FBEntities.FBObjects;
using Newtonsoft.Json.Linq;

namespace FBEntities.Example
{
	/// <summary>
	/// Downloads the JSON object at the URL given on the command line and prints its id and name.
	/// </summary>
	class Program
	{
		static void Main(string[] args)
		{
			string json = WebDownloader.DownloadJSON(args[0]);
			if (json == "")
			{
				Console.WriteLine("Nothing was downloaded from " + args[0] + ".");
				return;
			}
			FBObject fbObject = new FBObject();
			fbObject.Parse(JObject.Parse(json));
			Console.WriteLine("id: " + fbObject.id);
			Console.WriteLine("name: " + fbObject.name);
		}
	}
}
