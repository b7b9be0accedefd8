/*
 * Declares events for entity arrival and removal, plus filtered change subscriptions; the int that
 * SubscribeForChanges returns is what UnsubscribeForChanges takes.
 */
using System;

namespace ValteMex.Collector.Contract
{
    public interface IEntityManagerEvents
    {
        event EventHandler<EventEntityOperationArgs> EntityArrived;

        event EventHandler<EventEntityOperationArgs> EntityRemoved;

        int SubscribeForChanges(Func<Entity, bool> entityCondition, Action<Entity, EventEntityChangedArgs> callbackOnChanges, params string[] property);

        bool UnsubscribeForChanges(int subscribeID);
    }
}
