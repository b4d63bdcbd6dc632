/*
 * In-process publish/subscribe built on the PubSub namespace's extension methods, with one private
 * object as the hub identity. Subscribers register a handler type rather than an instance. Each
 * published message resolves that type through the service locator and calls its Handle method.
 */
using System;
using PubSub;
using ElviRa.ServiceLocator;

namespace ElviRa.Infrastructure.Messaging
{
    public class InternalMessenger : IPublishInternalMessages, ISubscribeToInternalMessages
    {
        private readonly object _pubSub = new object();

        public void Publish<T>(T message) where T : class
        {
            _pubSub.Publish(message);
        }

        /// <summary>
        /// Fails at registration time if the type cannot handle T, throwing ArgumentTypeException
        /// with both type names in the message.
        /// </summary>
        public void Subscribe<T>(Type handlerType) where T : class
        {
            if (!typeof(IHandleMessage<T>).IsAssignableFrom(handlerType))
            {
                var message = "Argument must be of type IHandleMessage<" + typeof(T).FullName + "> but was of type " + handlerType.FullName;
                throw new ArgumentTypeException(message, handlerType, "handlerType");
            }

            // Resolution happens inside the delegate, at publish time, so each message gets
            // whatever the locator returns when it arrives.
            Action<T> handler = publishedEvent =>
                                    {
                                        var handlerInstance = Locator.Resolve<IHandleMessage<T>>(handlerType);
                                        handlerInstance.Handle(publishedEvent);
                                    };
            _pubSub.Subscribe(handler);
        }
    }
}
