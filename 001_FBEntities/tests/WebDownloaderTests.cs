/*
 * Exercises WebDownloader against real sockets on the loopback address. Most tests start a
 * LocalServer whose callback writes a fixed answer, call one WebDownloader method, then check both
 * the returned text and what the server recorded. They cover query and form encoding, gzip
 * answers, error statuses, connections closed without an answer, cookies kept by a CookieManager,
 * XML posting, image downloads, multipart uploads, and a photo upload that is shrunk and
 * re-encoded.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Xunit;
using ZalveLor;

namespace FBEntities.Tests
{
	public class WebDownloaderTests
	{
		private static string TempFile(string extension)
		{
			// The GUID in "N" format is 32 hex digits without hyphens, so tests never share a file
			// name.
			return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
		}

		[Fact]
		public void MakeRequestGetPutsEncodedArgsIntoTheQuery()
		{
			using (LocalServer server = new LocalServer((r, rsp) => LocalServer.Reply(rsp, "answer")))
			{
				Dictionary<string, string> args = new Dictionary<string, string> { { "q", "a b&c" }, { "n", "1" } };
				string result = WebDownloader.MakeRequest(new Uri(server.Url + "path"), HttpVerb.GET, args);

				Assert.Equal("answer", result);
				Assert.Equal("GET", server.Requests[0].Method);
				// The space in "a b&c" becomes "+" and the ampersand becomes %26, so the server
				// still sees two args rather than a third split at the "&".
				Assert.Equal("/path?q=a+b%26c&n=1", server.Requests[0].PathAndQuery);
			}
		}

		[Theory]
		[InlineData(HttpVerb.POST)]
		[InlineData(HttpVerb.DELETE)]
		public void MakeRequestSendsArgsAsAFormBody(HttpVerb verb)
		{
			// The answer comes gzip-compressed, as the request allows.
			using (LocalServer server = new LocalServer((r, rsp) =>
			{
				// leaveOpen is true, so disposing the GZipStream writes the gzip trailer but
				// leaves the response stream for LocalServer to close.
				rsp.AddHeader("Content-Encoding", "gzip");
				using (GZipStream zip = new GZipStream(rsp.OutputStream, CompressionMode.Compress, true))
					zip.Write(Encoding.UTF8.GetBytes("done"), 0, 4);
			}))
			{
				Dictionary<string, string> args = new Dictionary<string, string> { { "message", "hi there" } };
				string result = WebDownloader.MakeRequest(new Uri(server.Url), verb, args);

				Assert.Equal("done", result);
				Assert.Equal(verb.ToString(), server.Requests[0].Method);
				Assert.Equal("/", server.Requests[0].PathAndQuery);
				Assert.Equal("application/x-www-form-urlencoded", server.Requests[0].ContentType);
				Assert.Equal("message=hi+there", server.Requests[0].Text);

				// No args send an empty body.
				Assert.Equal("done", WebDownloader.MakeRequest(new Uri(server.Url), verb, null));
				// Requests[1] is the second call, the one with null args.
				Assert.Equal("", server.Requests[1].Text);
			}
		}

		[Fact]
		public void MakeRequestReturnsTheBodyOfAnErrorStatus()
		{
			using (LocalServer server = new LocalServer((r, rsp) => LocalServer.Reply(rsp, "{\"error\":\"bad\"}", 400)))
			{
				// A 400 status still yields the server's body as the result rather than an
				// exception, so a caller can read the error it sent.
				Assert.Equal("{\"error\":\"bad\"}", WebDownloader.MakeRequest(new Uri(server.Url), HttpVerb.GET, null));
			}
		}

		[Fact]
		public void RequestsAnswerAnEmptyStringWhenTheServerClosesWithoutAResponse()
		{
			string file = TempFile(".txt");
			File.WriteAllText(file, "file contents");
			// Reads each whole request, then closes the connection with no answer.
			TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			new Thread(() =>
			{
				try
				{
					while (true)
						using (Socket socket = listener.AcceptSocket())
						{
							// The client waits for an answer and never closes, so without this
							// timeout Receive would block; after 300 ms the SocketException ends
							// the loop and the using block closes the socket unanswered.
							socket.ReceiveTimeout = 300;
							try { while (socket.Receive(new byte[65536]) > 0) { } }
							catch (SocketException) { }
						}
				}
				catch (SocketException) { }
			}) { IsBackground = true }.Start();
			// The listener was bound to port 0, so LocalEndpoint tells which port the system
			// picked.
			string url = "http://127.0.0.1:" + ((IPEndPoint) listener.LocalEndpoint).Port + "/";

			Assert.Equal("", WebDownloader.MakeRequest(new Uri(url), HttpVerb.GET, null));
			Assert.Equal("", WebDownloader.PostXml(new Uri(url), XDocument.Parse("<a/>")));
			Assert.Equal("", WebDownloader.GetFileQueryResponse(new Dictionary<string, string>(), new FileInfo(file), "text/plain", url, null));
			listener.Stop();
			File.Delete(file);
		}

		[Fact]
		public void PostDataCarriesACookieToTheNextCallOfTheSameManager()
		{
			using (LocalServer server = new LocalServer((r, rsp) =>
			{
				// Only the login answer sets the cookie, so any later Cookie header must come from
				// the manager's store.
				if (r.PathAndQuery == "/login")
					rsp.AppendHeader("Set-Cookie", "session=abc; Path=/");
				rsp.ContentLength64 = 2;
				LocalServer.Reply(rsp, "ok");
			}))
			{
				// An answer with a Content-Length that is left open keeps its connection, and only
				// two are allowed to one server: the third call of the session would wait.
				CookieManager cookies = new CookieManager();
				Assert.Equal("ok", WebDownloader.PostData(server.Url + "login", "user=me", cookies));
				Assert.Equal("ok", WebDownloader.PostData(server.Url + "next", "a=1", cookies));
				Assert.Equal("ok", WebDownloader.PostData(server.Url + "next", "a=2", cookies));
				Assert.Equal("ok", WebDownloader.PostData(server.Url + "next", "a=1"));

				Assert.Equal("user=me", server.Requests[0].Text);
				Assert.Null(server.Requests[0].Cookie);
				// The third call, two after the login, still carries the cookie, so the manager
				// keeps it across calls.
				Assert.Equal("session=abc", server.Requests[2].Cookie);
				// The fourth call has no manager, so nothing is sent although this server set a
				// cookie.
				Assert.Null(server.Requests[3].Cookie);
			}
		}

		[Fact]
		public void DownloadJsonGivesAnEmptyStringWhenNothingListens()
		{
			// FreePort hands back a port it has just released, so the connection is refused and
			// the result is the empty string that Program checks for.
			Assert.Equal("", WebDownloader.DownloadJSON("http://127.0.0.1:" + LocalServer.FreePort() + "/"));
		}

		[Fact]
		public void PostXmlSendsTheDocumentAndReturnsTheAnswer()
		{
			using (LocalServer server = new LocalServer((r, rsp) => LocalServer.Reply(rsp, "<ok/>")))
			{
				// The non-ASCII letters make the byte comparison below show that the document is
				// sent as UTF-8.
				XDocument doc = XDocument.Parse("<methodCall><methodName>get_config</methodName><params><param><value><string>Grüße</string></value></param></params></methodCall>");

				Assert.Equal("<ok/>", WebDownloader.PostXml(new Uri(server.Url), doc));
				Assert.Equal("POST", server.Requests[0].Method);
				Assert.Equal("text/xml", server.Requests[0].ContentType);
				Assert.Equal(Encoding.UTF8.GetBytes(doc.ToString()), server.Requests[0].Body);
			}
		}

		[Fact]
		public void DownloadImageFileWritesTheBodyToAFileAndHandsItOutAsAStream()
		{
			byte[] image = new byte[5000];
			// A fixed seed gives the same 5000 bytes on each run; they are no valid image, so the
			// checks show the body is passed through byte for byte.
			new Random(1).NextBytes(image);
			using (LocalServer server = new LocalServer((r, rsp) => rsp.OutputStream.Write(image, 0, image.Length)))
			{
				string file = TempFile(".png");
				Assert.True(WebDownloader.DownloadImageFile(file, server.Url + "a.png"));
				Assert.Equal(image, File.ReadAllBytes(file));
				File.Delete(file);

				using (Stream stream = WebDownloader.DownloadImageFile(server.Url + "a.png"))
				{
					MemoryStream read = new MemoryStream();
					stream.CopyTo(read);
					Assert.Equal(image, read.ToArray());
				}
			}
		}

		[Fact]
		public void UploadFilesToRemoteUrlSendsEachFileAsAMultipartPart()
		{
			string file = TempFile(".txt");
			File.WriteAllText(file, "file contents");
			using (LocalServer server = new LocalServer((r, rsp) => LocalServer.Reply(rsp, "uploaded")))
			{
				Dictionary<string, string> args = new Dictionary<string, string> { { "name", "a" } };
				Assert.Equal("uploaded", WebDownloader.UploadFilesToRemoteUrl(server.Url, new[] { file }, args));

				Received received = server.Requests[0];
				// The boundary is whatever follows the nine characters of "boundary=" in the
				// Content-Type the client chose.
				string boundary = received.ContentType.Substring(received.ContentType.IndexOf("boundary=") + 9);
				Assert.StartsWith("multipart/form-data", received.ContentType);
				// Expected: a CRLF before the first boundary, fields before files, the first file
				// part named file0 as application/octet-stream, and the closing boundary ending in
				// "--".
				Assert.Equal("\r\n--" + boundary + "\r\nContent-Disposition: form-data; name=\"name\"\r\n\r\na\r\n--" + boundary +
					"\r\nContent-Disposition: form-data; name=\"file0\"; filename=\"" + Path.GetFileName(file) + "\"\r\nContent-Type: application/octet-stream\r\n\r\nfile contents\r\n--" + boundary + "--\r\n", received.Text);
			}
			File.Delete(file);
		}

		[Fact]
		public void GetFileQueryResponseSendsFieldsAndALargeImageAsPngWithin720()
		{
			string file = TempFile(".jpg");
			// Scaling 1440×900 by min(720/1440, 720/900) = 0.5 gives the 720×450 expected below,
			// with the ratio kept.
			using (Bitmap bitmap = new Bitmap(1440, 900))
				bitmap.Save(file, ImageFormat.Jpeg);
			List<int> progress = new List<int>();
			EventHandler<PercentCompleteArgs> callBack = (s, e) => progress.Add(e.Percent);
			using (LocalServer server = new LocalServer((r, rsp) => LocalServer.Reply(rsp, "{\"id\":\"1\"}")))
			{
				Dictionary<string, string> fields = new Dictionary<string, string> { { "message", "a photo" } };
				string result = WebDownloader.GetFileQueryResponse(fields, new FileInfo(file), "image/jpeg", server.Url, callBack);

				Assert.Equal("{\"id\":\"1\"}", result);
				string body = server.Requests[0].Text;
				Assert.Contains("Content-Disposition: form-data; name=\"message\"\r\n\r\na photo\r\n", body);
				string header = "filename=\"" + Path.GetFileName(file) + "\"\r\nContent-Type: image/jpeg\r\n\r\n";
				// The image bytes run from the end of the file part's header to the last CRLF and
				// dashes, where the closing boundary begins.
				int start = body.IndexOf(header) + header.Length;
				int end = body.LastIndexOf("\r\n--");
				// Latin-1 turns each char back into the byte it came from, so the PNG bytes are
				// recovered exactly.
				byte[] sent = Encoding.GetEncoding(28591).GetBytes(body.Substring(start, end - start));
				using (Bitmap png = new Bitmap(new MemoryStream(sent)))
				{
					Assert.Equal(ImageFormat.Png, png.RawFormat);
					// The file was declared image/jpeg in its part header yet arrives as a PNG of
					// half the size.
					Assert.Equal(new Size(720, 450), png.Size);
				}
			}
			Assert.NotEmpty(progress);
			// The last percentage reported is at least 100.
			Assert.True(progress[progress.Count - 1] >= 100);
			File.Delete(file);
		}
	}
}
