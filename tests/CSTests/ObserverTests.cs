/*
 * Exercises the static EventChannels registry and the ObserverEvent value type through small test
 * doubles. Subscribers record each ChannelEvent they are handed, so assertions can count
 * deliveries and inspect source, channel, name and value. Because the registry is static, each
 * test uses its own channel names to keep its counts apart.
 */
using System.Collections.Generic;
using Observer;
using Xunit;

namespace CSTests
{
    public class ObserverTests
    {
        class Publisher : IPublisher { }

        class Subscriber : ISubscriber
        {
            public readonly List<ChannelEvent> Received = new List<ChannelEvent>();
            public void ChannelNotification(ChannelEvent Evt) { Received.Add(Evt); }
        }

        /// <summary>
        /// Re-implements ISubscriber explicitly, so dispatch reaches this method: it records the
        /// event, then unregisters itself from every channel while the publish is still in
        /// progress.
        /// </summary>
        class LeavingSubscriber : Subscriber, ISubscriber
        {
            void ISubscriber.ChannelNotification(ChannelEvent Evt) { ChannelNotification(Evt); EventChannels.UnregisterAll(this); }
        }

        /// <summary>
        /// A no-op observable, used only as the source object of an ObserverEvent.
        /// </summary>
        class Source : IObservable
        {
            public void Register(IObserver Observer) { }
            public void Unregister(IObserver Observer) { }
        }

        [Fact]
        public void SubscriberReceivesChannelEventsOnlyWhileRegistered()
        {
            var publisher = new Publisher();
            var subscriber = new Subscriber();
            EventChannels.Register("Prices", subscriber);
            // The second Register with the same channel and subscriber is expected to be ignored,
            // since the test asserts exactly one delivery.
            EventChannels.Register("Prices", subscriber);
            EventChannels.Publish(publisher, "Prices", "Changed", 12.5);
            EventChannels.Publish(publisher, "Other", "Changed", 1);

            var evt = Assert.Single(subscriber.Received);
            Assert.Same(publisher, evt.Source);
            Assert.Equal("Prices", evt.Channel);
            Assert.Equal("Changed", evt.Name);
            Assert.Equal(12.5, evt.Value);

            EventChannels.Unregister("Prices", subscriber);
            EventChannels.Publish(publisher, "Prices", "Changed", 13);
            Assert.Single(subscriber.Received);
            // One Unregister empties the channel, even though Register was called twice.
            Assert.Equal(0, EventChannels.Subscribers("Prices"));
        }

        [Fact]
        public void UnregisterAllRemovesTheSubscriberFromEveryChannel()
        {
            var subscriber = new Subscriber();
            EventChannels.Register("A", subscriber);
            EventChannels.Register("B", subscriber);
            EventChannels.UnregisterAll(subscriber);
            EventChannels.Publish(new Publisher(), "A", "x", null);
            EventChannels.Publish(new Publisher(), "B", "x", null);
            Assert.Empty(subscriber.Received);

            var leaving = new LeavingSubscriber();
            EventChannels.Register("C", leaving);
            // Registered after the leaving subscriber, so its delivery checks that one subscriber
            // removing itself mid-publish doesn't stop the rest.
            EventChannels.Register("C", subscriber);
            EventChannels.Publish(new Publisher(), "C", "x", null);
            Assert.Single(leaving.Received);
            Assert.Single(subscriber.Received);
        }

        [Fact]
        public void ObserverEventCarriesSourceNameAndValue()
        {
            var source = new Source();
            var evt = new ObserverEvent(source, "IsDirty", true);
            Assert.Same(source, evt.Source);
            Assert.Equal("IsDirty", evt.Name);
            Assert.Equal(true, evt.Value);
            // The two-argument constructor leaves Value null.
            Assert.Null(new ObserverEvent(source, "Total").Value);
        }
    }
}
