/*
 * Named event an observable sends to observers, with an optional value that is null when omitted.
 */
using System;

namespace Observer
{
	[Serializable()]
	public class ObserverEvent : EventBase
	{
		private string mName;
		private object mValue;

		public ObserverEvent(IObservable Source, string Name, object Value = null) :
			base(Source)
		{
			mName = Name;
			mValue = Value;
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
