/*
 * Contracts for in-process messaging: typed handlers, publishing of class messages, and
 * subscribing a handler type per message type.
 */
using System;

namespace ElviRa.Infrastructure.Messaging
{
    public interface IHandleMessage<T>
    {
        void Handle(T message);
    }

    public interface IPublishInternalMessages
    {
        void Publish<T>(T message) where T : class;
    }

    public interface ISubscribeToInternalMessages
    {
        void Subscribe<T>(Type handlerType) where T : class;
    }
}
