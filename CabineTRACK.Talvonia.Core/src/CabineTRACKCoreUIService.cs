/*
 * Lets WCF clients subscribe a duplex callback channel, then pushes station changes and database
 * connection state changes from SystemManager to every subscriber. A static constructor attaches
 * the SystemManager handlers, and a static callback list, locked on itself, is shared by all
 * service instances. Each broadcast collects the callbacks that throw and removes them once its
 * lock is released. The other operations pass queries and station edits through to SystemManager
 * or CabineTRACKCoreService.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using System.ServiceModel;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using CabineTRACK.Talvonia.Core.My;
using RenleTro.Logger;

namespace CabineTRACK.Talvonia.Core
{
    public class CabineTRACKCoreUIService : ICoreUIService
    {

        // A callback list that allows us to broadcast events to all subscribers:
        private static List<ICoreUIServiceEvents> Callbacks = new List<ICoreUIServiceEvents>();

        /// <summary>
        /// Runs once per process, before first use of the type, so the SystemManager handlers are
        /// attached one time no matter how many service instances WCF creates.
        /// </summary>
        static CabineTRACKCoreUIService()
        {

            // Register event handlers from the system manager:
            SystemManager.StationChanged += new StationChangedDelegate(StationChanged);
            SystemManager.DatabaseConnectionStateChanged += new ServiceStateChangedDelegate(DatabaseConnectionStateChanged);

        }

        public CabineTRACKCoreUIService()
        {
        }

        private static void StationChanged(StationEventType EventType, StationInfo StnInfo)
        {

            // While the core service is not running, events are dropped rather than queued for
            // later.
            if (!CabineTRACKCoreService.ServiceRunning) return;


            // Failed callbacks are gathered here rather than removed inside the foreach, because
            // removing from Callbacks while enumerating it would throw.
            List<ICoreUIServiceEvents> FaultedClients = new List<ICoreUIServiceEvents>();
            lock (Callbacks)
            {
                foreach (ICoreUIServiceEvents cb in Callbacks)
                {

                    try
                    {
                        // Each client call is made while the lock is held, so a slow client delays
                        // subscribes, unsubscribes and other broadcasts. A failure is caught per
                        // client, so the remaining subscribers still get the event.
                        cb.StationChanged(EventType, StnInfo);
                    }
                    catch (CommunicationException cex)
                    {
                        FaultedClients.Add(cb);
                        AppLogger.LogMsg(LogLevel.LOG_WARN, "A WCF communication error in the UI service: " + cex.Message + cex.StackTrace);
                    }
                    catch (Exception ex)
                    {
                        FaultedClients.Add(cb);
                        AppLogger.LogMsg(LogLevel.LOG_ERROR, "A general failure in the OPC UI service callback. {0}", ex.ToString());
                    }
                }
            }


            // Removal runs after the lock is released; RemoveListener takes the same lock again
            // for each entry.
            if (FaultedClients.Count > 0)
                RemoveFaultedClients(FaultedClients);


        }

        /// <summary>
        /// Same broadcast pattern as StationChanged, delivering the new status through
        /// ServiceStateChanged.
        /// </summary>
        private static void DatabaseConnectionStateChanged(ServiceStatus Status)
        {


            if (CabineTRACKCoreService.ServiceRunning)
            {
                List<ICoreUIServiceEvents> FaultedClients = new List<ICoreUIServiceEvents>();
                lock (Callbacks)
                {
                    foreach (ICoreUIServiceEvents cb in Callbacks)
                    {

                        try
                        {
                            cb.ServiceStateChanged(Status);
                        }
                        catch (CommunicationException cex)
                        {
                            FaultedClients.Add(cb);
                            AppLogger.LogMsg(LogLevel.LOG_WARN, "A WCF communication error in the UI service: {0}. {1}", cex.Message, cex.StackTrace);
                        }
                        catch (Exception ex)
                        {
                            FaultedClients.Add(cb);
                            AppLogger.LogMsg(LogLevel.LOG_ERROR, "A general failure in the UI service callback. {0}", ex.ToString());
                        }

                    }
                }

                if (FaultedClients.Count > 0)
                    RemoveFaultedClients(FaultedClients);

            }
        }

        public void Subscribe()
        {
            // OperationContext.Current is only set during a WCF call, so this works only when
            // invoked as a service operation; the channel returned is the caller's own callback.
            AddListener(OperationContext.Current.GetCallbackChannel<ICoreUIServiceEvents>());

        }

        public void Unsubscribe()
        {
            // Removes one matching entry; a channel subscribed twice stays registered once.
            RemoveListener(OperationContext.Current.GetCallbackChannel<ICoreUIServiceEvents>());
        }

        public string GetVersion()
        {
            return MyProject.Application.Info.Version.ToString();
        }

        public List<StationInfo> GetAllStations()
        {
            return SystemManager.GetAllStations();
        }

        public bool UpdateStationList()
        {
            return SystemManager.UpdateStationList();
        }

        public List<ServiceStatus> GetServiceStatuses()
        {
            return SystemManager.GetDatabaseStatus();
        }

        public List<StationMaster> GetStationList()
        {
            // Starts as null; GetStationMasterList fills it through ref.
            List<StationMaster> result = default(List<StationMaster>);

            if (!CabineTRACKCoreService.GetStationMasterList(ref result))
            {
                // A failed read returns null, so the client can tell a failure apart from an empty
                // list.
                result = null;
            }

            return result;
        }

        public bool UpdateStation(StationMaster StnMaster)
        {
            return CabineTRACKCoreService.UpdateStation(StnMaster);
        }

        public bool InsertStation(StationMaster StnMaster)
        {
            return CabineTRACKCoreService.InsertStation(StnMaster);
        }

        public bool DeleteStation(string LineNumber)
        {
            return CabineTRACKCoreService.DeleteStation(LineNumber);
        }

        #region Callback list

        private void AddListener(ICoreUIServiceEvents callback)
        {
            lock (Callbacks)
            {
                // Null channels are ignored; duplicates are not checked, so subscribing twice
                // delivers each event twice.
                if (callback is object)
                    Callbacks.Add(callback);
            }
        }

        private static void RemoveListener(ICoreUIServiceEvents callback)
        {
            lock (Callbacks)
            {
                try
                {
                    // List.Remove returns false for a callback that is not in the list instead of
                    // throwing.
                    Callbacks.Remove(callback);
                }
                catch (Exception ex)
                {
                }
            }
        }

        private static void RemoveFaultedClients(List<ICoreUIServiceEvents> FaultedClients)
        {

            if (FaultedClients.Count > 0)
            {
                foreach (ICoreUIServiceEvents cb in FaultedClients)
                {
                    try
                    {
                        RemoveListener(cb);
                    }
                    catch (Exception ex)
                    {
                    }
                }
                // Empties the caller's list after every entry has been removed.
                FaultedClients.Clear();
            }
        }

        #endregion

    }
}
