/*
 * Event sent on a named channel, where the publisher is the source and the channel name chooses
 * which subscribers receive it.
 */
using System;

namespace Observer
{
	[Serializable()]
	public class ChannelEvent : EventBase
	{
		/// <summary>
		/// The empty default is always overwritten by the constructor.
		/// </summary>
		private string mChannel = "";
		private string mName;
		private object mValue;

		public ChannelEvent(IPublisher Source, string Channel, string Name,
			object Value) : base(Source)
		{
			mName = Name;
			mValue = Value;
			mChannel = Channel;
		}

		public string Channel
		{
			get { return mChannel; }
		}

		public string Name
		{
			get { return mName; }
		}

		public object Value
		{
			get { return mValue; }
		}

	}
}
