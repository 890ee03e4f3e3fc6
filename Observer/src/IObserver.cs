/*
 * Receives any EventBase, which the receiver casts to read subtype details.
 */
namespace Observer
{
	public interface IObserver
	{
		void Notification(EventBase Evt);
	}
}
