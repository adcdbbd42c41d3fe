/*
 * Static HTTP helpers for form posts, cookie-carrying GETs, image downloads to a file or a stream,
 * multipart file uploads, XML posts, and verb-based API requests. Methods that take a
 * CookieManager call PublishCookies before sending and, where they read a response, StoreCookies
 * after it, so one shared manager carries a session across calls. GetRawResponse is the shared GET
 * step under DownloadJSON and DownloadHTML. Many text-returning methods turn a failed response
 * into an empty string or the server's error body rather than throwing. UploadFilesToRemoteUrl has
 * no such handling. Uploaded images are re-encoded as PNG by getImageBytes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Net;
using System.Text;
using System.Xml.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using System.Web;
using ZalveLor;
using XFControls;

namespace FBEntities
{
	public class WebDownloader
	{
		/// <summary>
		/// Sent as the User-Agent header by PostData, the first GetRawResponse attempt, PostXml and
		/// MakeRequest. The image downloads and uploads do not set it.
		/// </summary>
		private static string userAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.0; Trident/4.0; SLCC1; .NET CLR 2.0.50727; InfoPath.2; MS-RTC LM 8; .NET CLR 3.5.30729; .NET CLR 3.0.30729; .NET4.0C; .NET4.0E)";
		/// <summary>
		/// Lower-case extensions that isImage compares against; a matching file is re-encoded by
		/// getImageBytes before GetFileQueryResponse sends it.
		/// </summary>
		internal static String[] IMAGES = new String[] { "png", "jpg", "jpeg", "bmp", "gif" };
		/// <summary>
		/// In milliseconds. GetRawResponse first waits a quarter of it (15000 by default), then
		/// retries with all of it.
		/// </summary>
		public static int LoginTimeOut = 60000;

		internal const String ANDCLAUSE = " AND";
		/// <summary>
		/// NEWLINE and PREFIX frame the multipart parts that GetFileQueryResponse builds; NEWLINE
		/// also frames the parts in UploadFilesToRemoteUrl.
		/// </summary>
		internal const String NEWLINE = "\r\n";
		internal const String PREFIX = "--";
		internal const String VERSION = "1.0";

		/// <summary>
		/// Uses a fresh CookieManager, so no cookies from earlier calls are sent and those received
		/// are not kept after the call.
		/// </summary>
		public static String PostData(String url, String poststring)
		{
			CookieManager cookieManager = new CookieManager();
			return PostData(url, poststring, cookieManager);
		}

		/// <summary>
		/// Sends poststring as a UTF-8 form body and returns the response text. Returns null for a
		/// null or empty body, and the empty string when GetResponse throws a WebException.
		/// </summary>
		public static String PostData(String url, String poststring, CookieManager cookieManager)
		{
			if (String.IsNullOrEmpty(poststring)) { return null; }

			HttpWebRequest request = (HttpWebRequest) WebRequest.Create(url);
			cookieManager.PublishCookies(request);
			request.Method = "POST";
			request.ContentType = "application/x-www-form-urlencoded";
			request.UserAgent = userAgent;
			request.AllowAutoRedirect = true;
			request.AllowWriteStreamBuffering = true;
			// A null Proxy sends the request directly, skipping proxy detection.
			request.Proxy = null;

			// ContentLength must be the UTF-8 byte count, not the character count; "é" is one
			// character but two bytes.
			byte[] bytes = Encoding.UTF8.GetBytes(poststring);
			request.ContentLength = bytes.Length;
			Stream reqDataStream = request.GetRequestStream();
			reqDataStream.Write(bytes, 0, bytes.Length);
			reqDataStream.Close();

		    HttpWebResponse rsp = null;

		    // HttpWebRequest reports non-success statuses as WebException too, so for an error
		    // page rsp stays null and no body or cookies are read.
		    try
		    {
		        rsp = (HttpWebResponse)request.GetResponse();
		    }
		    catch (WebException) { /*swallow_exception*/ }

		    if (rsp != null)
			{
				cookieManager.StoreCookies(rsp);
			}
			else
			{
				return "";
			}

			String retVal = "";
			Stream memStream = rsp.GetResponseStream();
			StreamReader streamReader = new StreamReader(memStream);
			retVal = streamReader.ReadToEnd();
			streamReader.Close();
			rsp.Close();
			return retVal;
		}

		/// <summary>
		/// Issues a GET with the manager's cookies and returns the response unread, or null when
		/// both attempts fail. Any exception from the first attempt, not only a timeout, triggers
		/// the second. The caller owns the returned response and must close it.
		/// </summary>
		public static HttpWebResponse GetRawResponse(String url, CookieManager cookieManager)
		{
			HttpWebRequest webRequest;
			HttpWebResponse httpResponse;
			try
			{
				webRequest = (HttpWebRequest) HttpWebRequest.Create(new Uri(url));
				webRequest.UserAgent = userAgent;
				webRequest.Timeout = LoginTimeOut / 4;
				webRequest.Method = "GET";
                webRequest.Proxy = null;

				cookieManager.PublishCookies(webRequest);
				httpResponse = (HttpWebResponse) webRequest.GetResponse();
			}
			catch (System.Exception)
			{
				//Try again with the full timeout.
				try
				{
					webRequest = (HttpWebRequest) HttpWebRequest.Create(new Uri(url));
					webRequest.UserAgent = userAgent;
					webRequest.Timeout = LoginTimeOut;
					webRequest.Method = "GET";

					cookieManager.PublishCookies(webRequest);
					httpResponse = (HttpWebResponse) webRequest.GetResponse();
				}
				catch (System.Exception)
				{
					httpResponse = null;
				}
			}

			return httpResponse;
		}

		public static String DownloadJSON(String url)
		{
			return DownloadJSON(url, new CookieManager());
		}

		/// <summary>
		/// Reads the body of GetRawResponse as text and stores response cookies; nothing checks
		/// that the text is JSON. When GetRawResponse returns null, reading its stream throws
		/// inside the try. The method then returns the empty string, as for any other failure.
		/// </summary>
		public static String DownloadJSON(String url, CookieManager cookieManager)
		{
			String retVal = "";
			try
			{
				HttpWebResponse httpResponse = GetRawResponse(url, cookieManager);
				if (httpResponse != null)
					cookieManager.StoreCookies(httpResponse);

				Stream memStream = httpResponse.GetResponseStream();

				StreamReader streamReader = new StreamReader(memStream);

				retVal = streamReader.ReadToEnd();
				streamReader.Close();
				memStream.Close();
				httpResponse.Close();
				
			}
			catch (System.Exception)
			{
			}
			return retVal;
		}

		/// <summary>
		/// Both DownloadHTML overloads forward to DownloadJSON with identical behavior.
		/// </summary>
		public static String DownloadHTML(String url)
		{
			return DownloadJSON(url, new CookieManager());
		}

		public static String DownloadHTML(String url, CookieManager cookieManager)
		{
			return DownloadJSON(url, cookieManager);
		}

		/// <summary>
		/// Saves the body at url to filePath and returns true only when the whole body was copied.
		/// Any failure gives false, and a copy that breaks midway can leave a partial file on disk.
		/// </summary>
		public static bool DownloadImageFile(String filePath, String url)
		{
			HttpWebRequest httpRequest = null;
			HttpWebResponse httpResponse = null;
			bool retVal = false;

			try
			{
				// A 300 KB buffer; the loop below copies chunk by chunk, so the body size is not
				// limited by it.
				byte[] buff = new byte[300 * 1024];

				httpRequest = (HttpWebRequest) WebRequest.Create(url);
				httpRequest.Method = "GET";
				httpRequest.Timeout = 120000;
				httpResponse = (HttpWebResponse) httpRequest.GetResponse();

				// Only status 200 proceeds. Any other status that does not throw, such as 206,
				// leaves retVal false.
				if (httpResponse.StatusCode.ToString().Equals("OK"))
				{
					Stream responseStream = httpResponse.GetResponseStream();
					Stream fout = null;

					try
					{
						if (File.Exists(filePath))
						{
							// The old file is deleted first because OpenOrCreate does not
							// truncate. A longer old file would otherwise keep its tail after the
							// new bytes.
							File.Delete(filePath);
						}
						fout = File.Open(filePath,FileMode.OpenOrCreate,FileAccess.Write);

						int bytesRead = 1;
						while (bytesRead != 0)
						{
							bytesRead = responseStream.Read(buff, 0, buff.Length);
							// Writing bytesRead bytes, not buff.Length, stops a short read from
							// adding stale buffer bytes. The final pass reads 0 and writes
							// nothing.
							fout.Write(buff, 0, bytesRead);
							fout.Flush();
						}
						retVal = true;
					}
					catch (System.Exception) { /*swallow_exception*/ }
					finally { fout.Close(); fout = null; }
				}
			}
			catch (System.Exception) { /*swallow_exception*/ }
			finally
			{
				if (httpRequest != null) { httpRequest = null; }
				if (httpResponse != null) { httpResponse.Close(); httpResponse = null; }
			}

			return retVal;
		}

		/// <summary>
		/// Returns the open response stream for a 200 response, otherwise null. The stream belongs
		/// to the response, so the caller must close it to release the connection.
		/// </summary>
		public static Stream DownloadImageFile(String url)
		{
			HttpWebRequest httpRequest = null;
			HttpWebResponse httpResponse = null;
			Stream retVal = null;

			try
			{
				httpRequest = (HttpWebRequest) WebRequest.Create(url);
				httpRequest.Method = "GET";
				httpRequest.Timeout = 120000;
				httpResponse = (HttpWebResponse) httpRequest.GetResponse();

				if (httpResponse.StatusCode.ToString().Equals("OK"))
				{
					retVal = httpResponse.GetResponseStream();
				}
			}
			catch (System.Exception) { /*swallow_exception*/ }
			finally
			{
				if (httpRequest != null) { httpRequest = null; }
				// The response is closed only when no stream is handed back, since closing it
				// would also close the returned stream.
				if (httpResponse != null && retVal == null) { httpResponse.Close(); httpResponse = null; };
			}

			return retVal;
		}

		/// <summary>
		/// Buffers the whole multipart body in memory so ContentLength is known before sending.
		/// Each of args is sent as a form field, then each file as a part named "file" and its index.
		/// </summary>
		public static String UploadFilesToRemoteUrl(string url, string[] files, Dictionary<string, string> args)
		{

			long length = 0;

			// The tick count in hex makes the boundary differ between calls; a boundary must not
			// appear inside any part.
			string boundary = "----------------------------" + DateTime.Now.Ticks.ToString("x");

			HttpWebRequest httpWebRequest = (HttpWebRequest) HttpWebRequest.Create(url);
			httpWebRequest.ContentType = "multipart/form-data; boundary=" + boundary;
			httpWebRequest.Method = "POST";
			httpWebRequest.KeepAlive = true;
			httpWebRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;

			Stream memStream = new System.IO.MemoryStream();

			// Each part is preceded by CRLF, "--", the boundary and CRLF, and the same bytes
			// follow every part but the last file, which gets the closing "--" terminator.
			byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes(NEWLINE + "--" + boundary + NEWLINE);
			byte[] closingbytes = System.Text.Encoding.ASCII.GetBytes(NEWLINE + "--" + boundary + "--" + NEWLINE);
			memStream.Write(boundarybytes, 0, boundarybytes.Length);
			length += boundarybytes.Length;

			// Each field is written as headers, a blank line and the value, then boundarybytes.
			// Because boundarybytes begins with CRLF, it also ends the value.
			foreach (KeyValuePair<string, string> pair in args)
			{
				byte[] fieldbytes = System.Text.Encoding.UTF8.GetBytes("Content-Disposition: form-data; name=\"" + pair.Key + "\"\r\n\r\n" + pair.Value);
				memStream.Write(fieldbytes, 0, fieldbytes.Length);
				memStream.Write(boundarybytes, 0, boundarybytes.Length);
			}

			const string formdataTemplate = "Content-Disposition: form-data; name=\"file{0}\"; filename=\"{1}\"\r\n" +
											"Content-Type: application/octet-stream\r\n\r\n";

			// With no files the body ends after the last field's boundary and is never closed with
			// the terminator.
			for (int i = 0; i < files.Length; i++)
			{
				// Only the file name, not its directory, goes into the header. Parts are named
				// file0, file1 and so on by index.
				string formitem = string.Format(formdataTemplate, i, Path.GetFileName(files[i]));
				byte[] formitembytes = System.Text.Encoding.UTF8.GetBytes(formitem);
				memStream.Write(formitembytes, 0, formitembytes.Length);
				length += formitembytes.Length;

				// Files are copied into the memory buffer in 1 KB chunks, so the whole upload must
				// fit in memory.
				FileStream fileStream = new FileStream(files[i], FileMode.Open, FileAccess.Read);
				byte[] buffer = new Byte[1024];

				int bytesRead = 0;
				while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
				{
					memStream.Write(buffer, 0, bytesRead);
					length += bytesRead;
				}
				byte[] endbytes = i < files.Length - 1 ? boundarybytes : closingbytes;
				memStream.Write(endbytes, 0, endbytes.Length);
				length += endbytes.Length;
				fileStream.Close();
			}

			// Taken from the memory stream itself, which counts every byte written, field parts
			// included.
			httpWebRequest.ContentLength = memStream.Length;

			Stream requestStream = httpWebRequest.GetRequestStream();

			// Rewinds to the start before the buffered body is copied into one array and written
			// to the request.
			memStream.Position = 0;
			byte[] tempBuffer = new byte[memStream.Length];
			memStream.Read(tempBuffer, 0, tempBuffer.Length);
			memStream.Close();
			requestStream.Write(tempBuffer, 0, tempBuffer.Length);
			requestStream.Close();

			// Not wrapped in a try, so an HTTP error status or network failure throws to the
			// caller.
			WebResponse webResponse = httpWebRequest.GetResponse();

			Stream responseStream = webResponse.GetResponseStream();
			StreamReader streamReader = new StreamReader(responseStream);

			string retVal = streamReader.ReadToEnd();

			webResponse.Close();
			httpWebRequest = null;
			webResponse = null;

			return retVal;
		}

		/// <summary>
		/// Posts the parameters and one file as multipart/form-data, with the file in a part named
		/// "source", and returns the response text. Images are re-encoded by getImageBytes first;
		/// other files are sent as read. CallBack gets progress percentages only when it is an
		/// EventHandler&lt;PercentCompleteArgs&gt;; any other delegate is ignored.
		/// </summary>
		public static String GetFileQueryResponse(IEnumerable<KeyValuePair<String, String>> parameterDictionary, System.IO.FileSystemInfo uploadFile, String contentType, String url, Delegate CallBack)
		{
			String retVal;
			// The boundary is only the tick count in hex, with invariant culture so the digits do
			// not depend on locale.
			String boundary = DateTime.Now.Ticks.ToString("x", System.Globalization.CultureInfo.InvariantCulture);
			String sendUrl = url;

			// For "video/avi", every "api." in the URL becomes "api-video.".
			if (contentType == "video/avi")
			{
				sendUrl = sendUrl.Replace("api.", "api-video.");
			}

			StringBuilder builder = new StringBuilder();
			// Each parameter part is a boundary line, a Content-Disposition header, a blank line,
			// the value, and CRLF.
			foreach (KeyValuePair<String, String> pair in parameterDictionary)
			{
				builder.Append(PREFIX).Append(boundary).Append(NEWLINE);
				builder.Append("Content-Disposition: form-data; name=\"").Append(pair.Key).Append("\"");
				builder.Append(NEWLINE);
				builder.Append(NEWLINE);
				builder.Append(pair.Value);
				builder.Append(NEWLINE);
			}

			// packaging begins here
			builder.Append(PREFIX).Append(boundary).Append(NEWLINE);
			builder.Append("Content-Disposition: form-data; name=\"source\"; filename=\"").Append(uploadFile.Name).Append("\"").Append(NEWLINE);
			builder.Append("Content-Type: ").Append(contentType).Append(NEWLINE).Append(NEWLINE);

			byte[] fileBytes = new byte[0];
			// Images arrive as PNG bytes, while the part's Content-Type header still carries
			// contentType as the caller passed it.
			if (isImage(uploadFile.FullName))
				fileBytes = getImageBytes(uploadFile.FullName, true);
			else
			{
				using (FileStream fs = File.Open(uploadFile.FullName, FileMode.Open))
				{
					fileBytes = new byte[fs.Length];
					fs.Read(fileBytes, 0, fileBytes.Length);
				}
			}

			byte[] formItemBytes = System.Text.Encoding.UTF8.GetBytes(builder.ToString());
			// The leading CRLF ends the file bytes; the trailing PREFIX after the boundary marks
			// the end of the body.
			byte[] boundaryBytes = System.Text.Encoding.UTF8.GetBytes(NEWLINE + PREFIX + boundary + PREFIX + NEWLINE);

			HttpWebRequest request = (HttpWebRequest) HttpWebRequest.Create(sendUrl);
			request.Proxy = null;
			request.Accept = "*/*";
			// ContentLength is fixed before anything is written, so all three arrays must be
			// written in full and in this order.
			request.ContentLength = formItemBytes.Length + fileBytes.Length + boundaryBytes.Length;
			request.ContentType = "multipart/form-data; boundary=" + boundary;
			request.Method = "POST";
			using (Stream requestStream = request.GetRequestStream())
			{
				requestStream.Write(formItemBytes, 0, formItemBytes.Length);

				int offset = 0;
				int blockSize = 4096;
				int fileLength = fileBytes.Length;
				// Writes in 4096-byte blocks, with offset counting blocks. For 10000 bytes the
				// writes are 4096, 4096 and 1808, fileLength goes 5904, 1808, -2288, and the
				// callback gets 40, 81 and 100.
				while (fileLength > 0)
				{
					if (fileLength - blockSize > 0)
						requestStream.Write(fileBytes, (offset++) * blockSize, blockSize);
					else
						requestStream.Write(fileBytes, (offset++) * blockSize, fileLength);
					fileLength -= blockSize;
					if (CallBack != null && CallBack is EventHandler<PercentCompleteArgs>)
					{
						// After the last block fileLength is zero or negative, and counts as zero, so
						// the final report is 100. An empty file skips the loop and never calls back.
						double percent = (double) (fileBytes.Length - Math.Max(fileLength, 0)) / fileBytes.Length;
						percent *= 100;
						((EventHandler<PercentCompleteArgs>) CallBack).Invoke(null, new PercentCompleteArgs((int) percent));
					}
				}

				requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);
			}

			try
			{
				// An error status throws a WebException here and is handled by the catch below.
				HttpWebResponse response = (HttpWebResponse) request.GetResponse();
				using (StreamReader reader = new StreamReader(response.GetResponseStream()))
				{
					retVal = reader.ReadToEnd();
				}
			}
			catch (WebException ex)
			{
				// Error responses are returned as text; with no response, as on a timeout, the
				// text is empty.
				retVal = ex.Response == null ? "" : new StreamReader(ex.Response.GetResponseStream()).ReadToEnd();
			}

			return retVal;
		}

		/// <summary>
		/// Posts the document's text as UTF-8 with content type text/xml and returns the response
		/// body. On a WebException it returns the server's error body instead.
		/// </summary>
		public static String PostXml(Uri url, XDocument doc)
		{
			HttpWebRequest request = (HttpWebRequest) WebRequest.Create(url);
			request.Method = "POST";
			request.UserAgent = userAgent;

			String postData = doc.ToString();
			// UTF-8 keeps every character of the XML.
			UTF8Encoding encoding = new UTF8Encoding();
			byte[] bytes = encoding.GetBytes(postData);

			request.ContentType = "text/xml";
			request.ContentLength = bytes.Length;

			request.KeepAlive = true;

			request.ProtocolVersion = new Version(1, 1);
			request.Headers.Add("Accept-Language: en-us");
			request.Headers.Add("Cache-Control: no-cache");

			Stream newStream = request.GetRequestStream();
			newStream.Write(bytes, 0, bytes.Length);
			newStream.Close();

			try
			{
				using (HttpWebResponse response = (request.GetResponse() as HttpWebResponse))
				{
					StreamReader r = new StreamReader(response.GetResponseStream());
					return r.ReadToEnd();
				}
			}
			catch (WebException e)
			{
				// A failure with no response, such as a timeout, gives an empty string.
				return e.Response == null ? "" : new StreamReader(e.Response.GetResponseStream()).ReadToEnd();
			}
		}

		/// <summary>
		/// For GET, args go into the query string; for POST and DELETE, into a form-encoded body.
		/// Any other verb sends no args. Returns the response body, or the error body on a
		/// WebException.
		/// </summary>
		public static String MakeRequest(Uri url, HttpVerb httpVerb, Dictionary<String, String> args)
		{
			if (args != null && args.Keys.Count > 0 && httpVerb == HttpVerb.GET)
			{
				String theArgsString = EncodeDictionary(args, true);
				// The encoded text starts with '?' and is appended to the URL text unchanged.
				url = new Uri(url.ToString() + theArgsString);
			}
			// Null args becomes an empty dictionary, so POST and DELETE send an empty body with
			// ContentLength 0.
			if (args == null)
				args = new Dictionary<String, String>();
			HttpWebRequest request = (HttpWebRequest) WebRequest.Create(url);
			request.Method = httpVerb.ToString();
			request.UserAgent = userAgent;

			if (httpVerb == HttpVerb.POST || httpVerb == HttpVerb.DELETE)
			{
				String postData = EncodeDictionary(args, false);
				// ASCII is enough because UrlEncode leaves only ASCII characters, percent-escaping
				// the rest.
				ASCIIEncoding encoding = new ASCIIEncoding();
				byte[] bytes = encoding.GetBytes(postData);

				request.ContentType = "application/x-www-form-urlencoded";
				request.ContentLength = bytes.Length;

				request.Accept = "image/gif, image/jpeg, image/pjpeg, application/x-ms-application, application/vnd.ms-xpsdocument, application/xaml+xml, application/x-ms-xbap, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, application/vnd.xfdl; version=\"6.5.0\", application/x-shockwave-flash, */*";
				request.Method = httpVerb.ToString();
				request.KeepAlive = true;

				request.ProtocolVersion = new Version(1, 1);
				request.Headers.Add("Accept-Language: en-us");
				// Claims gzip and deflate support, and the response is decompressed before it is read.
				request.Headers.Add("Accept-Encoding: gzip, deflate");
				request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
				request.Headers.Add("Cache-Control: no-cache");

				Stream newStream = request.GetRequestStream();
				newStream.Write(bytes, 0, bytes.Length);
				newStream.Close();
			}

			try
			{
				using (HttpWebResponse response = (request.GetResponse() as HttpWebResponse))
				{
					StreamReader r = new StreamReader(response.GetResponseStream());
					return r.ReadToEnd();
				}
			}
			catch (WebException e)
			{
				// A failure with no response, such as a timeout, gives an empty string.
				return e.Response == null ? "" : new StreamReader(e.Response.GetResponseStream()).ReadToEnd();
			}
		}

		/// <summary>
		/// Builds key=value pairs joined by '&amp;', with a leading '?' when questionMark is set.
		/// The final character is trimmed, so an empty dict gives an empty string.
		/// </summary>
		private static String EncodeDictionary(Dictionary<String, String> dict, Boolean questionMark)
		{
			StringBuilder builder = new StringBuilder();

			if (questionMark)
			{
				builder.Append("?");
			}

			foreach (KeyValuePair<String, String> pair in dict)
			{
				builder.Append(HttpUtility.UrlEncode(pair.Key));
				builder.Append("=");
				builder.Append(HttpUtility.UrlEncode(pair.Value));
				builder.Append("&");
			}
			// Example: {a:1, b:2} with questionMark builds "?a=1&b=2&", and the trim gives
			// "?a=1&b=2".
			if (builder.Length > 0)
				builder.Remove(builder.Length - 1, 1);
			return builder.ToString(); // The encoded dictionary
		}

		/// <summary>
		/// Loads the file as a Bitmap and returns it encoded as PNG. When resize is set and either
		/// side exceeds 720 pixels, the image is first drawn into a new bitmap sized by
		/// XFControlUtils.ScaleToFitInside against a 720x720 box. Images within the limit are still
		/// re-encoded, so a JPEG is returned as PNG bytes.
		/// </summary>
		private static byte[] getImageBytes(String fileName, bool resize)
		{
			byte[] retVal = new byte[0];
			using (MemoryStream ms = new MemoryStream())
			{
				using (Bitmap imageToSave = new Bitmap(fileName))
				{
					if ((imageToSave.Width > 720 || imageToSave.Height > 720) && resize)
					{
						System.Drawing.Rectangle croppingSize = new Rectangle(0, 0, 720, 720);
						System.Drawing.Rectangle rect = new System.Drawing.Rectangle(0, 0, imageToSave.Width, imageToSave.Height);
						System.Drawing.Rectangle theSize = XFControlUtils.ScaleToFitInside(croppingSize, rect, false);
						using (Bitmap theImage = new Bitmap(theSize.Width, theSize.Height))
						{
							using (Graphics graphic = Graphics.FromImage(theImage))
							{
								// Draws the whole source rectangle into theSize, scaling the
								// picture onto the new bitmap.
								graphic.DrawImage(imageToSave, theSize, rect, GraphicsUnit.Pixel);
							}

							ImageFormat format = System.Drawing.Imaging.ImageFormat.Png;
							theImage.Save(ms, format);
							retVal = ms.ToArray();
						}
					}
					else
					{
						ImageFormat format = System.Drawing.Imaging.ImageFormat.Png;
						imageToSave.Save(ms, format);
						retVal = ms.ToArray();
					}
				}
			}

			return retVal;
		}

		private static bool isImage(String fileName)
		{
			// Lower-cases the path and compares the text after its last '.' with IMAGES; a name
			// with no dot is compared whole. For example, "photo.JPG" gives "jpg", which matches.
			return IMAGES.Contains(fileName.ToLower().Split('.').Last());
		}
	}
}
