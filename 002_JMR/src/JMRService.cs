using System.ServiceProcess;

namespace JMR
{
    /// <summary>
    /// The Windows service that JMRInstall.Main runs; it hands its start and stop on to JMR_Code.
    /// </summary>
    public class JMRService : ServiceBase
    {
        private JMR_Code jmrCode = new JMR_Code();

        public JMRService()
        {
            ServiceName = "JMR";
        }

        protected override void OnStart(string[] args)
        {
            jmrCode.OnStart();
        }

        protected override void OnStop()
        {
            jmrCode.OnStop();
        }
    }
}
