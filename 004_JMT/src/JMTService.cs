using System.ServiceProcess;

namespace JMT
{
    /// <summary>
    /// The Windows service that JMTInstall.Main runs; its start, stop and shutdown hand on to
    /// JMT_Code. The stop closes JMS fast, as JMT_Code.OnStop asks for in place of OnShutdown.
    /// </summary>
    public class JMTService : ServiceBase
    {
        private JMT_Code jmtCode = new JMT_Code();

        public JMTService()
        {
            ServiceName = "JMT";
            CanShutdown = true;
        }

        protected override void OnStart(string[] args)
        {
            jmtCode.OnStart();
        }

        protected override void OnStop()
        {
            jmtCode.OnStop(true);
        }

        protected override void OnShutdown()
        {
            jmtCode.OnShutdown();
        }
    }
}
