/*
 * Polls the notifications API for a summary object and a list of notification items, keeps the
 * latest of each, and raises events when either one changes. The constructor appends the auth key
 * to both URLs and queues one fetch of each on the thread pool. StartUpdates repeats those fetches
 * every minute through a forms timer. ManualUpdate runs both fetches on the calling thread after
 * setting FBCache.BlockNextCache. Each fetch replaces its stored field with a new object, and the
 * events fire on whichever thread ran that fetch.
 */
using FBEntities.FBObjects;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using XFControls;
using System.Windows.Forms;
using XDAFacebook;

namespace FBEntities.FBObjects
{
	public class FBNotifications : IUpdateable
	{
		public event EventHandler Updated;
		public event EventHandler Clicked;
		public event UpdateEventHandler ListUpdated;
		public event UpdateEventHandler NotificationUpdated;
		private List<FBNotificationListObject> _list;
		private FBNotificationObject _notification;
		private Timer _timer;
		private bool _show;
		public bool Show { get { return _show; } set { _show = value; } }
		/// <summary>
		/// The auth key is appended in the constructor, so all later requests use the key's value
		/// at construction time.
		/// </summary>
		private string getUrl = "https://api." + Settings.Domain + ".com/method/notifications.get?format=JSON&";
		private string getListUrl = "https://api." + Settings.Domain + ".com/method/notifications.getList?format=JSON&";
		/// <summary>
		/// The interval is in milliseconds, so 60000 gives one poll per minute.
		/// </summary>
		private int time = 60000;//1 minute
		public FBNotifications()
		{
			getUrl += FBParseUtilities.authKey;
			getListUrl += FBParseUtilities.authKey;
			_list = new List<FBNotificationListObject>();
			// These first fetches run on pool threads, so right after construction the list may
			// still be empty and GetNotifictaions may return null.
			System.Threading.WaitCallback w = new System.Threading.WaitCallback(this.updateNotification);
			System.Threading.WaitCallback w2 = new System.Threading.WaitCallback(this.updateList);
			System.Threading.ThreadPool.QueueUserWorkItem(w);
			System.Threading.ThreadPool.QueueUserWorkItem(w2);
		}
		public List<FBNotificationListObject> GetNotificationList()
		{
			return _list;
		}
		public FBNotificationObject GetNotifictaions()
		{
			return _notification;
		}
		/// <summary>
		/// Starts a timer that periodically updates the notification and notifications lists.
		/// </summary>
		public void StartUpdates()
		{
			// Disposing the previous timer lets StartUpdates be called again without leaving two
			// timers polling.
			if (_timer != null)
				_timer.Dispose();
			_timer = new Timer();
			_timer.Interval = time;
			_timer.Tick += delegate
			{
				System.Threading.WaitCallback w = new System.Threading.WaitCallback(this.updateNotification);
				System.Threading.WaitCallback w2 = new System.Threading.WaitCallback(this.updateList);
				// The Tick handler only queues the fetches, so the network work runs off the
				// thread that raises Tick.
				System.Threading.ThreadPool.QueueUserWorkItem(w);
				System.Threading.ThreadPool.QueueUserWorkItem(w2);
			};
			_timer.Enabled = true;
		}
		/// <summary>
		/// Gets number of unread notifications.
		/// </summary>
		/// <returns>Number of unread notifications</returns>
		public int GetNumber()
		{
			// This counts every item in the stored list, and no read state is checked here.
			return _list.Count;
		}
		public void OnClick()
		{
			if (Clicked != null)
				Clicked(this, new EventArgs());
		}
		/// <summary>
		/// Updates the list and notification immediately.
		/// </summary>
		public void ManualUpdate()
		{
			// The flag is set before each of the two fetches, and both fetches run synchronously
			// on the caller's thread.
			FBCache.BlockNextCache = true;
			updateList(null);
			FBCache.BlockNextCache = true;
			updateNotification(null);
		}
		private void updateList(object val)
		{
			string s = FBCache.GetJSON("updatelist", getListUrl, false);
			// A null or empty response leaves the stored list and Show unchanged.
			if (!string.IsNullOrEmpty(s))
			{
				JObject o = JObject.Parse(s);
				JArray objs = o["notifications"] as JArray;
				List<FBNotificationListObject> newList = new List<FBNotificationListObject>();
				// objs is null when the response has no "notifications" array, and the stored list
				// is kept.
				if (objs == null)
					return;
				for (int i = 0; i < objs.Count; i++)
				{
					// Null entries are skipped, so the new list can be shorter than the array.
					if (objs[i].Type == JTokenType.Null)
						continue;
					FBNotificationListObject obj = new FBNotificationListObject();
					obj.Parse(objs[i] as JObject);
					newList.Add(obj);
				}
				// Change is judged by the notification ids, so a list with the same number of
				// different items is stored and raises the events too.
				if (!_list.Select(n => n.notification_id).SequenceEqual(newList.Select(n => n.notification_id)))
				{
					// Ids are compared in order. Stored [1,2] against new [1,2] raises nothing,
					// but [2,1] is stored and raises events. Show becomes true even when the new
					// list is empty.
					_list = newList;
					Show = true;
					if (ListUpdated != null)
						ListUpdated(this, new EventArgs());
					if (Updated != null)
						Updated(this, new EventArgs());
				}
			}
		}
		private void updateNotification(object val)
		{
			string s = FBCache.GetJSON("update", getUrl, false);
			if (!string.IsNullOrEmpty(s))
			{
				JObject o = JObject.Parse(s);
				FBNotificationObject newNotification = new FBNotificationObject(o);
				// The first response is always stored, because _notification starts as null. After
				// that, change is judged by FBNotificationObject.Equals.
				if (_notification == null || !_notification.Equals(newNotification))
				{
					_notification = newNotification;
					if (NotificationUpdated != null)
						NotificationUpdated(this, new EventArgs());
					if (Updated != null)
						Updated(this, new EventArgs());
				}
			}
		}
	}
}
