/*
 * Callbacks the server posts to the UI thread for client events.
 */
namespace SocketServer
{
    public interface ServerEvent
    {
        void userEnter(object data);
        void gotData(object data);
        void delUser(object data);
        void Onsend(object data);
    }
}
