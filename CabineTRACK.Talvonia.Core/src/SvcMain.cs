/*
 * Runs as a Windows service: the constructor prepares the event log source, OnStart builds the
 * logger, registers the CALVENEX96 and CALVENEX128 parsers, starts a SystemManager thread and
 * opens two ServiceHost instances, and OnStop closes the hosts before shutting the manager's
 * threads down. The three fields are set only in OnStart, so OnStop null-checks each one in case
 * OnStart returned early.
 */
using System;
using System.Diagnostics;
using System.ServiceModel;

using RenleTro;
using RenleTro.Logger;
using RenleTro.CabineTRACK.CALVENEX;

namespace CabineTRACK.Talvonia.Core
{
    partial class SvcMain : System.ServiceProcess.ServiceBase
    {
        public SvcMain()
        {
            InitializeComponent();

            //Set up the event log
            EventLog.Log = SvcMain.EVENTLOGGER_LOGNAME;
            EventLog.Source = SvcMain.EVENTLOGGER_SOURCE;
            // Registering a source that already exists throws, so the source is created only when
            // missing, and it is tied to the CabineTRACK log.
            if (!EventLog.SourceExists(SvcMain.EVENTLOGGER_SOURCE))
            {
                EventLog.CreateEventSource(SvcMain.EVENTLOGGER_SOURCE, SvcMain.EVENTLOGGER_LOGNAME);
            }
            // Caps the log at 10240 KB; the property is written only when it differs.
            if (EventLog.MaximumKilobytes != 10240)
            {
                EventLog.MaximumKilobytes = 10240;
            }
        }

        protected override void OnStart(string[] args)
        {
            if (!App.ConfigLoaded) return; //Don't start if the configuration wasn't loaded

            //Clear loggers, setup the windows event log.
            AppLogger.Clear();
            // VerboseLogging picks the level passed to the event log logger: Verbose when set,
            // Notice otherwise.
            if (App.Configuration.VerboseLogging)
            {
                AppLogger.Add(new WindowsEventLogLogger(LogLevel.Verbose, EVENTLOGGER_SOURCE, EventLog.Log));
            }
            else
            {
                AppLogger.Add(new WindowsEventLogLogger(LogLevel.Notice, EVENTLOGGER_SOURCE, EventLog.Log));
            }

            //Start up the system manager.
            AppLogger.LogMsgUncond(LogLevel.Verbose, "{0} V{1} Started.", My.MyProject.Application.Info.Title, My.MyProject.Application.Info.Version.ToString());

            // Parsers are registered before SystemManager and the service hosts start.
            CALVENEX96Factory.Register(); //Register the CALVENEX96 parsers.
            CALVENEX128Factory.Register(); //Register the CALVENEX128 parsers.

            mSysMgr = new SystemManager();
            mSysMgr.Start();

            //Start the PRITAVIK
            mCoreHost = new ServiceHost(typeof(CabineTRACKCoreService));
            mCoreUIHost = new ServiceHost(typeof(CabineTRACKCoreUIService));

            // The hosts are opened last, after the manager thread has been started.
            mCoreHost.Open();
            mCoreUIHost.Open();
        }

        protected override void OnStop()
        {
            AppLogger.LogMsgUncond(LogLevel.Verbose, "{0} V{1} Stopped.", My.MyProject.Application.Info.Title, My.MyProject.Application.Info.Version.ToString());

            if (mCoreHost != null) mCoreHost.Close();
            if (mCoreUIHost != null) mCoreUIHost.Close();

            //Shutdown threads
            if (mSysMgr != null) RenleTro.Threading.ThreadManager.ShutdownThreads(10000, mSysMgr);
        }

        //The main entry point for the process
        [MTAThread()]
        [DebuggerNonUserCode()]
        public static void Main()
        {
            System.ServiceProcess.ServiceBase[] ServicesToRun;
            // ServiceBase.Run blocks while the service control manager drives OnStart and OnStop
            // on this single instance.
            ServicesToRun = new System.ServiceProcess.ServiceBase[] { new SvcMain() };
            System.ServiceProcess.ServiceBase.Run(ServicesToRun);
        }

        protected SystemManager mSysMgr;
        protected ServiceHost mCoreHost;
        protected ServiceHost mCoreUIHost;
    }
}
