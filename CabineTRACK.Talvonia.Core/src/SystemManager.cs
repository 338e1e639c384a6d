/*
 * Runs a manager thread that starts the station and data snapshot managers, waits on the shutdown
 * event, then shuts both down and waits for them. The managers live in static fields so the static
 * methods can reach them; before InitManager runs, those methods return an empty list or false, or
 * do nothing. Database connection changes from two sources are recorded in two static
 * ServiceStatus objects and forwarded through DatabaseConnectionStateChanged, while station
 * changes are forwarded through StationChanged.
 */
using System.Threading;
using System.Collections.Generic;

using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;

using RenleTro;
using RenleTro.Threading;
using RenleTro.Logger;
using RenleTro.Data.DB;

namespace CabineTRACK.Talvonia.Core
{
    public class SystemManager : ThreadManager
    {
        protected static StationManager mStnMgr = null;
        protected static DataSnapshotManager mDataSnapshotMgr = null;

        /// <summary>
        /// DBStateChangeHandler matches incoming statuses to these by ServiceName; a status whose
        /// name matches neither is not recorded but is still forwarded.
        /// </summary>
        private static ServiceStatus DatabaseStatus = new ServiceStatus("Core Database", default(ServiceStatus.ServiceState), "");
        private static ServiceStatus RFIDDatabaseStatus = new ServiceStatus("RFID Database", default(ServiceStatus.ServiceState), "");

        public override string Name
        {
            get
            {
                return "RenleTro System Manager";
            }
        }


        public static event ServiceStateChangedDelegate DatabaseConnectionStateChanged;
        public static event StationChangedDelegate StationChanged;

        protected override void ThreadMain()
        {
            // Do initialization stuff here
            InitManager();

            //Wait for shutdown event
            WaitHandle[] hWaits = { ShutdownEvent };

            // Execution Loop
            while (true)
            {
                //Check for shutdown event, then wait until it is signalled
                if (ShutdownEvent.WaitOne(0)) break;
                // WaitOne(0) leaves at once if shutdown was already signalled; otherwise WaitAny
                // blocks until it is, and the next pass breaks out to ShutdownManager.
                WaitHandle.WaitAny(hWaits);
            }

            ShutdownManager();
        }

        protected void InitManager()
        {
            AppLogger.LogMsgUncond(LogLevel.Verbose, "Starting System Manager");

            //Add the database status handlers
            CabineTRACKCoreService.DBConnectionStateChange += DBStateChangeHandler;
            // One handler serves both sources; the ServiceStatus it receives tells them apart by
            // name.
            RFIDExportDBManager.DBManager2.DBConnectionStateChange += DBStateChangeHandler;

            //Setup the Core Service
            CabineTRACKCoreService.SetDatabaseObject(Globals.GetCoreDatabase());

            //Start the threads
            mStnMgr = StationManager.GetInstance();
            // The relay is attached before Start and the first UpdateStationList call.
            mStnMgr.StationChanged += StnMgr_StationChanged;
            mStnMgr.Start();
            mStnMgr.UpdateStationList();

            // Given the core snapshot database, the CALVENEX database and a one-element table list
            // holding the configured snapshot table name.
            mDataSnapshotMgr = new DataSnapshotManager(Globals.GetCoreSnapshotDatabase(), Globals.GetCALVENEXDatabase(), new List<string> { App.Configuration.SnapshotTableName });
            mDataSnapshotMgr.Start();
        }


        private void DBStateChangeHandler(ServiceStatus State)
        {
            if (State.ServiceName == DatabaseStatus.ServiceName)
            {
                DatabaseStatus.SetState(State.State, State.ErrMsg);
            }
            else if (State.ServiceName == RFIDDatabaseStatus.ServiceName)
            {
                RFIDDatabaseStatus.SetState(State.State, State.ErrMsg);
            }

            // Copying the event to a local before the null check means a subscriber removed on
            // another thread between the check and the call cannot leave it invoking null.
            ServiceStateChangedDelegate handler = DatabaseConnectionStateChanged;
            if (handler != null)
            {
                handler(State);
            }
        }


        /// <summary>Get the data for all stations in the system.</summary>
        /// <returns>All stations currently known to the core service.</returns>
        public static List<StationInfo> GetAllStations()
        {
            //If the manager exists get the list, otherwise just return an empty list.
            if (mStnMgr != null)
            {
                return mStnMgr.GetStationList();
            }
            else
            {
                return new List<StationInfo>();
            }
        }

        /// <summary>Forces the system to perform a data snapshot after the current timer elapses.</summary>
        public static void ForceSnapshot()
        {
            if (mDataSnapshotMgr != null)
            {
                mDataSnapshotMgr.PerformDataSnapshotNow();
            }
        }

        /// <summary>
        /// Returns whether a refresh was requested; false means InitManager has not yet created the
        /// station manager.
        /// </summary>
        public static bool UpdateStationList()
        {
            if (mStnMgr != null)
            {
                mStnMgr.UpdateStationList();
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>Gets the connection status of the databases.</summary>
        public static List<ServiceStatus> GetDatabaseStatus()
        {
            // The list always holds the core entry first, then the RFID entry.
            return new List<ServiceStatus> { DatabaseStatus, RFIDDatabaseStatus };
        }

        protected void ShutdownManager()
        {
            AppLogger.LogMsgUncond(LogLevel.Verbose, "Shutting down System Manager");
            // Both managers are signalled before either is awaited, so they wind down at the same
            // time rather than one after the other.
            mStnMgr.Shutdown();
            mDataSnapshotMgr.Shutdown();

            //Wait for shutdown
            mStnMgr.WaitForShutdown(-1);
            mDataSnapshotMgr.WaitForShutdown(-1);
        }

        /// <summary>
        /// Relays station events from the station manager to the static StationChanged event,
        /// copying the delegate to a local as DBStateChangeHandler does.
        /// </summary>
        public void StnMgr_StationChanged(StationEventType EventType, StationInfo StnInfo)
        {
            StationChangedDelegate handler = StationChanged;
            if (handler != null)
            {
                handler(EventType, StnInfo);
            }
        }
    }
}
