/*
 * Checks InternalMessenger's subscription by handler type. Each publish builds a new handler
 * instance and passes it the message, and subscribing a handler for a message type it does not
 * handle is refused.
 */
using System;
using System.Collections.Generic;
using ElviRa.Infrastructure.Messaging;
using Xunit;

public class MessagingTests
{
    public class Ping
    {
        public string Text;
    }

    public class PingHandler : IHandleMessage<Ping>
    {
        /// <summary>
        /// Static, so the test can see what the instances built inside the messenger received; the
        /// lists are shared by every test in the process.
        /// </summary>
        public static readonly List<string> Received = new List<string>();
        public static readonly HashSet<PingHandler> Instances = new HashSet<PingHandler>();

        public PingHandler() { Instances.Add(this); }

        public void Handle(Ping message) { Received.Add(message.Text); }
    }

    [Fact]
    public void PublishedMessagesReachAFreshHandlerEachTime()
    {
        var messenger = new InternalMessenger();
        messenger.Subscribe<Ping>(typeof(PingHandler));
        messenger.Publish(new Ping { Text = "one" });
        messenger.Publish(new Ping { Text = "two" });
        Assert.Equal(new[] { "one", "two" }, PingHandler.Received);
        // Two publishes made two distinct handler instances.
        Assert.Equal(2, PingHandler.Instances.Count);
    }

    [Fact]
    public void SubscribingAHandlerOfAnotherMessageTypeFails()
    {
        var ex = Assert.Throws<ArgumentTypeException>(() => new InternalMessenger().Subscribe<string>(typeof(PingHandler)));
        // The exception names the handler type argument as its parameter.
        Assert.Equal("handlerType", ex.ParamName);
    }
}
