/*
 * Runs a throwaway HTTP server for the tests on a free loopback port, with a background thread
 * that serves one request at a time. Each request's method, path, content type, Cookie header and
 * whole body go into a Received and into Requests. The request is then handed to the test's
 * respond callback, and the response is closed after it returns. Dispose closes the listener,
 * which makes the waiting GetContext throw and ends the thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace FBEntities.Tests
{
	/// <summary>What the server was sent in one request.</summary>
	public class Received
	{
		public string Method, PathAndQuery, ContentType, Cookie;
		public byte[] Body;
		/// <summary>
		/// Code page 28591 is ISO-8859-1, which maps each byte to one char, so Text keeps a binary
		/// body intact and can be turned back into the same bytes.
		/// </summary>
		public string Text { get { return Encoding.GetEncoding(28591).GetString(Body); } }
	}

	/// <summary>
	/// An HttpListener on 127.0.0.1 that records each request and lets the test answer it.
	/// </summary>
	public sealed class LocalServer : IDisposable
	{
		public readonly string Url;
		public readonly List<Received> Requests = new List<Received>();
		private readonly HttpListener listener = new HttpListener();
		private readonly Action<Received, HttpListenerResponse> respond;

		public LocalServer(Action<Received, HttpListenerResponse> respond)
		{
			this.respond = respond;
			Url = "http://127.0.0.1:" + FreePort() + "/";
			listener.Prefixes.Add(Url);
			listener.Start();
			new Thread(Serve) { IsBackground = true }.Start();
		}

		public static int FreePort()
		{
			// Port 0 lets the system choose an unused port, which is read back and then released
			// for the HttpListener to take.
			TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint) probe.LocalEndpoint).Port;
			probe.Stop();
			return port;
		}

		public static void Reply(HttpListenerResponse response, string body, int status = 200)
		{
			response.StatusCode = status;
			byte[] bytes = Encoding.UTF8.GetBytes(body);
			response.OutputStream.Write(bytes, 0, bytes.Length);
		}

		private void Serve()
		{
			while (listener.IsListening)
			{
				HttpListenerContext context;
				// Closing the listener in Dispose makes GetContext throw, which ends this thread.
				try { context = listener.GetContext(); }
				catch (Exception) { return; }
				MemoryStream body = new MemoryStream();
				context.Request.InputStream.CopyTo(body);
				Received received = new Received
				{
					Method = context.Request.HttpMethod,
					PathAndQuery = context.Request.Url.PathAndQuery,
					ContentType = context.Request.ContentType,
					Cookie = context.Request.Headers["Cookie"],
					Body = body.ToArray()
				};
				lock (Requests) Requests.Add(received);
				respond(received, context.Response);
				context.Response.Close();
			}
		}

		public void Dispose()
		{
			listener.Close();
		}
	}
}
