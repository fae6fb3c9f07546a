// Stand-in for the remoting contract of the SignalWatch Live companion program: the interface its
// control object exposes at tcp://localhost:<ControlPort>/CSWLiveControl, with the members the
// parts call. The program itself is not here, so a connection to it fails as when it isn't running.
namespace SWLiveControl
{
    public interface ISWLiveControl
    {
        void SendImage(byte[] abData);

        struct TypeOrderInfo { }
        struct TypePositionInfo { }
    }
}
