/*
 * Routes subscriptions to the session's events. SessionClass holds this provider typed as
 * __Session_Event, so its add and remove accessors land in these explicit implementations, which
 * pass each handler on to the add_ or remove_ method for that event.
 */
namespace OSPOP3
{
    /// <summary>
    /// The five events of __Session_Event, each handed on to the add_ and remove_ methods of the
    /// other part.
    /// </summary>
    internal sealed partial class __Session_EventProvider
    {
        /// <summary>
        /// Explicit implementations are reachable only through a __Session_Event reference, which
        /// is how SessionClass calls them.
        /// </summary>
        event __Session_ConnectedEventHandler __Session_Event.Connected
        {
            add { add_Connected(value); }
            remove { remove_Connected(value); }
        }

        event __Session_ClosedEventHandler __Session_Event.Closed
        {
            add { add_Closed(value); }
            remove { remove_Closed(value); }
        }

        event __Session_ErrorPOP3EventHandler __Session_Event.ErrorPOP3
        {
            add { add_ErrorPOP3(value); }
            remove { remove_ErrorPOP3(value); }
        }

        event __Session_StatusChangedEventHandler __Session_Event.StatusChanged
        {
            add { add_StatusChanged(value); }
            remove { remove_StatusChanged(value); }
        }

        event __Session_StateChangedEventHandler __Session_Event.StateChanged
        {
            add { add_StateChanged(value); }
            remove { remove_StateChanged(value); }
        }
    }
}
