/*
 * Wraps a ChangeCallback delegate field as the Changed event; subscriptions combine into
 * Callbacks.
 */
namespace Eventing
{
    internal class Notifier
    {
        internal ChangeCallback Callbacks;

        internal event ChangeCallback Changed
        {
            add { Callbacks += value; }
            remove { Callbacks -= value; }
        }
    }
}
