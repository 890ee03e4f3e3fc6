/*
 * Process-wide static registry mapping channel names to subscriber lists, with one table shared by
 * every caller. Register creates a channel on first use, and the unregister methods drop a channel
 * once it is empty, so a channel exists only while it has subscribers. Publish calls each
 * subscriber's ChannelNotification synchronously, in registration order. Publishing to a channel
 * with no subscribers does nothing.
 */
namespace Observer
{
	public class EventChannels
	{
		private static System.Collections.Hashtable mChannels =
		new System.Collections.Hashtable();

		public static void Register(string Channel, ISubscriber Subscriber)
		{
			System.Collections.ArrayList subs;

			// if it doesn't exist the Channel we have to create it
			if (!mChannels.ContainsKey(Channel))
			{
				subs = new System.Collections.ArrayList();
				mChannels.Add(Channel, subs);
			}

			// we add the subscriber
			subs = (System.Collections.ArrayList)mChannels[Channel];
			// The Contains check keeps a subscriber registered only once per channel, so it gets
			// one notification per event.
			if (!subs.Contains(Subscriber)) subs.Add(Subscriber);
		}

		public static void Unregister(string Channel, ISubscriber Subscriber)
		{

			if (mChannels.ContainsKey(Channel))
			{
				System.Collections.ArrayList subs =
				(System.Collections.ArrayList)mChannels[Channel];
				if (subs.Contains(Subscriber)) subs.Remove(Subscriber);

				// Removing empty channels lets Subscribers report 0 for them.
				if (subs.Count == 0) mChannels.Remove(Channel);
			}
		}

		public static void UnregisterAll(ISubscriber Subscriber)
		{

			int j;
			// The keys are copied because removing entries while enumerating the live Keys
			// collection would throw.
			System.Collections.ArrayList keys =
			new System.Collections.ArrayList(mChannels.Keys);

			for (j = keys.Count - 1; j >= 0; j--)
			{

				System.Collections.ArrayList subs =
				(System.Collections.ArrayList)mChannels[keys[j]];

				if (subs.Contains(Subscriber)) subs.Remove(Subscriber);

				if (subs.Count == 0) mChannels.Remove(keys[j]);
			}
		}

		private static void NotifySubscribers(string Channel, ChannelEvent Evt)
		{
			if (mChannels.ContainsKey(Channel))
			{
				System.Collections.ArrayList subs =
				(System.Collections.ArrayList)mChannels[Channel];
				int j;
				// Count is reread on every pass, so a subscriber added during notification is also
				// called; when the list shifts under a subscriber that unregistered, j steps back.
				for (j = 0; j <= subs.Count - 1; j++)
				{
					object sub = subs[j];
					((ISubscriber)sub).ChannelNotification(Evt);
					if (j >= subs.Count || subs[j] != sub) j--;
				}
			}
		}


		public static void Publish(IPublisher Publisher, string Channel,
			string Name, object Value)
		{
			ChannelEvent evt = new ChannelEvent(Publisher, Channel, Name, Value);
			NotifySubscribers(Channel, evt);
		}

		public static void Publish(ChannelEvent evt)
		{
			NotifySubscribers(evt.Channel, evt);
		}

		/// <summary>
		/// Returns 0 for unknown channels; for example, after the last Unregister the channel is
		/// gone, so the result is 0.
		/// </summary>
		public static int Subscribers(string Channel)
		{
			int value = 0;

			if (mChannels.Contains(Channel))
			{
				value = ((System.Collections.ArrayList)mChannels[Channel]).Count;
			}

			return value;
		}
	}
}
