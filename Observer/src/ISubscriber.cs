/*
 * EventChannels calls this once per event published on each registered channel.
 */
namespace Observer
{
	public interface ISubscriber
	{
		void ChannelNotification(ChannelEvent Evt);
	}
}
