/*
 * Gets and changes station data for the UI by calling the core service over WCF rather than the
 * database. Every method builds a fresh CoreUIClient on the shared InstanceContext and the
 * endpoint named in App.Configuration, makes one call, and closes the client. On any exception the
 * client is aborted instead of closed and the error is logged. The method then returns a failure
 * value, null for GetStationList and false otherwise, instead of throwing.
 */
using RenleTro.CabineTRACK.PRITAVIK.Comm;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using RenleTro.Logger;
using System;
using System.Collections.Generic;
using System.ServiceModel;

namespace CabineTRACK.Talvonia.CoreUI
{
    public class DBManager
    {
        /// <summary>
        /// Created once in the static constructor and shared by every client, so service callbacks
        /// all reach the same CoreUICallbackHandler instance.
        /// </summary>
        static InstanceContext context;

        static DBManager()
        {
            context = new InstanceContext(new CoreUICallbackHandler());
        }

        public static List<StationMaster> GetStationList()
        {
            List<StationMaster> stations = new List<StationMaster>();
            CoreUIClient client = null;

            try
            {
                client = new CoreUIClient(context, App.Configuration.CoreEndpointName);
                stations = client.GetStationList();
                // Close runs only after a successful call. The catch uses Abort because a faulted
                // WCF channel cannot be closed cleanly.
                client.Close();
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Method: GetStationList Service Failure", ex);
                client?.Abort();
                // On failure the result is null rather than the empty list, so callers must check
                // for null before iterating.
                stations = null;
            }
            
            return stations;
        }

        public static bool UpdateStation(StationMaster StnInfo)
        {
            CoreUIClient client = null;
            bool bResult = false;

            try
            {
                client = new CoreUIClient(context, App.Configuration.CoreEndpointName);
                bResult =  client.UpdateStation(StnInfo);
                client.Close();
            }
            catch(Exception ex)
            {
                client?.Abort();
                AppLogger.LogMsg(LogLevel.Error, "Method: UpdateFavoriteMenuItem Service Failure", ex);
            }

            return bResult;
        }

        private static bool AddStation(StationMaster stnInfo)
        {
            CoreUIClient client = null;
            bool bResult = false;

            try
            {
                client = new CoreUIClient(context, App.Configuration.CoreEndpointName);
                bResult = client.InsertStation(stnInfo);
                client.Close();
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Method: AddStation Service Failure", ex);
                client?.Abort();
            }
            return bResult;
        }

        public static bool DeleteStation(string LineNumber)
        {
            CoreUIClient client = null;
            bool bResult = false;

            try
            {
                client = new CoreUIClient(context, App.Configuration.CoreEndpointName);
                bResult = client.DeleteStation(LineNumber);
                client.Close();
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Error, "Method: DeleteStation Service Failure", ex);
                client?.Abort();
            }
            return bResult;
        }

        /// <summary>
        /// SeqNum is not used; this public overload forwards to the private AddStation.
        /// </summary>
        public static bool AddStation(StationMaster StnInfo, int SeqNum) => AddStation(StnInfo);
    }
}
