// Stand-in for the Cassini web server library, which is not to be had here. JMT_Code declares a
// Cassini.Server that nothing starts, and stops it when set: a server that is not running has
// nothing to stop.
namespace Cassini
{
    public class Server
    {
        public void Stop()
        {
        }
    }
}
