/*
 * Moves tag observations and run verifications from the core service into an ODBC database on a
 * background thread. Each pass of ThreadMain fetches up to 100 of each. Pallet-item observations
 * are written as pallet item records and all other observations as export records. Run
 * verifications are then updated when a matching row exists and inserted otherwise, and each
 * success is reported back to CabineTRACKCoreService. A failed tag write raises the observation's
 * PostCode retry count, and a failed write of either kind ends that batch. The wait between passes
 * adapts (up to 30 s when idle, about 10 ms while work remains, 1 s after a failure), and
 * SetNewObservationsAvailable or shutdown can cut it short; the nested DBManager2 holds one static
 * connection shared by all callers, raises DBConnectionStateChange when its state flips, and can
 * copy records and failures into text backup files.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Text;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using RenleTro.CabineTRACK.PRITAVIK.Comm;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using RenleTro.Logger;
using RenleTro.Threading;
using RenleTro.NAAP;
using Data = RenleTro.Data;
using Odbc = System.Data.Odbc;


namespace CabineTRACK.Talvonia.Core
{
    /// <summary>
    /// Runs as a ThreadManager worker whose ThreadMain does its work only when Globals.RunMode is
    /// Application. In any other mode the thread body returns at once, without opening the
    /// database.
    /// </summary>
    public class RFIDExportDBManager : ThreadManager
    {
        #region Overriden ThreadManager Public Properties

        public override string Name
        {
            get { return "DBExportMngr"; }
        }
        #endregion
        
        /// <summary>
        /// Manual-reset and created unsignaled. It stays signaled after Set until ThreadMain resets
        /// it, so several Set calls between passes wake the loop once and none is lost.
        /// </summary>
        private ManualResetEvent mSetNewObservationsAvailEvent;
        public RFIDExportDBManager()
        {

            mSetNewObservationsAvailEvent = new ManualResetEvent(false);
        }

        /// <summary>
        /// Inform the exporting manager that new observations were added and are available for export
        /// </summary>
        public void SetNewObservationsAvailable()
        {
            // Only signals the event, so the export loop's WaitAny returns early instead of
            // sleeping out its full timeout.
            mSetNewObservationsAvailEvent.Set();
        }

        #region Private Properties
        /// <summary>
        /// Holds the batch for the current pass only. Retrieve100UnpostedTagObservations replaces
        /// it on each pass rather than appending, and sets it to an empty list if retrieval throws.
        /// </summary>
        protected List<TagObservation> mUnpostedTagObservations;
        /// <summary>
        /// Run-verification batch for the current pass, replaced in the same way by
        /// Retrieve100UnpostedRunVerifyObservations.
        /// </summary>
        protected List<RunVerification> mUnpostedRunVerifyObservations;
        #endregion

        #region Overriden ThreadManager Methods



        // This method is the main thread execution thread
        protected override void ThreadMain()
        {
            // Are we in application mode or service mode?
            if (Globals.RunMode == Globals.WinAppRunMode.Application)
            {
                // Wait Handles
                WaitHandle[] WaitHandles = new WaitHandle[] { mSetNewObservationsAvailEvent, ShutdownEvent };

                // Set only when the 10 ms ShutdownEvent poll at the top of a pass succeeds; the
                // do-while then ends and ShutdownManager runs.
                bool NeedsShutdown = false;
                // Carries over between passes and is rewritten near the end of each open pass. It
                // becomes 30000 when both batches were empty, 10 when there was work and no
                // failure, and 1000 after a failed write. Because the later "TimeOut != 1000" test
                // leaves 1000 alone, non-empty passes after one failure keep the 1 s wait until a
                // pass finds both batches empty.
                int TimeOut = 30000;    // thirty seconds

                // Initialize the manager
                InitManager();

                // Do the manager work
                do
                {
                    // Check for shutdown
                    if (ShutdownEvent.WaitOne(10))
                    {
                        NeedsShutdown = true;
                    }
                    else
                    {
                        // Open the database if necessary
                        if (!DBManager2.IsOpen)
                        {
                            // While the connection is closed, a pass only tries to open it and
                            // exports nothing. The new-observations event is reset only on passes
                            // where the database is open, so if it is already signaled, WaitAny
                            // returns at once and the next open attempt follows the 10 ms shutdown
                            // poll.
                            DBManager2.Open(Globals.ActiveConnString);
                        }
                        else
                        {
                            // Reset the new observations event before the records are retrieved, so
                            // one set while they load is kept
                            mSetNewObservationsAvailEvent.Reset();

                            // Retrieve 100 unposted tag observations and post to SQL
                            Retrieve100UnpostedTagObservations();

                            //Retrieve 100 unposted run verificiations
                            Retrieve100UnpostedRunVerifyObservations();

                            // Export 100 tag observations into SQL
                            foreach (TagObservation TagObs in mUnpostedTagObservations)
                            {
                                var observationType = TagObs.ObsType;
                                
                                //special case for pallet item observations
                                if (observationType == TagObservation.ObservationType.PalletItem)
                                {
                                    // Create and export RFIDPalletItemRecord
                                    var thisRec = new RFIDPalletItemRecord(TagObs.Timestamp, TagObs.TagId, TagObs.RunNumber,
                                        TagObs.Warehouse, TagObs.UserId, 0.0, 0.0, "");
                                    // On success the observation is reported processed with code
                                    // 0, and continue skips the export-record path below. A
                                    // pallet-item observation is never passed through
                                    // TryConvertTagObservationToRFIDExportRecord.
                                    if (LogRFIDPalletItem(thisRec))
                                    {
                                        CabineTRACKCoreService.NotifyMessagesProcessed(TagObs.RecordId, 0);
                                        continue;
                                    }
                                    // Retry counting. A PostCode below 0 becomes 1, any other
                                    // value goes up by one, and the new count is stored through
                                    // UpdateMessagePostCount. Once the count has reached 3, the
                                    // next failure sets it to 10 and reports the observation
                                    // processed with that code. Example: starting from 0, failures
                                    // give 1, 2 and 3, and the fourth failure gives 10.
                                    if (TagObs.PostCode >= 3)
                                    {
                                        TagObs.PostCode = 10;
                                        CabineTRACKCoreService.NotifyMessagesProcessed(TagObs.RecordId, TagObs.PostCode);
                                    }
                                    else
                                    {
                                        // IIf evaluates both branches and returns object, hence
                                        // the ToInteger conversion.
                                        TagObs.PostCode = Conversions.ToInteger(Interaction.IIf(TagObs.PostCode < 0,
                                            1, TagObs.PostCode + 1));
                                        CabineTRACKCoreService.UpdateMessagePostCount(TagObs.RecordId,
                                            TagObs.PostCode);
                                    }
                                    // A failure stops the whole tag batch: the remaining
                                    // observations are not tried in this pass, and the wait before
                                    // the next pass becomes one second.
                                    TimeOut = 1000;
                                    break;
                                }

                                // Create and export RFIDExportRecord
                                var export = TryConvertTagObservationToRFIDExportRecord(TagObs);
                                // TryConvertTagObservationToRFIDExportRecord returns null when
                                // building the record throws, and LogRFIDExportRecord treats null
                                // as a failure. A record that cannot be built therefore goes
                                // through the same retry counting as a failed insert.
                                if (LogRFIDExportRecord(export))
                                {
                                    CabineTRACKCoreService.NotifyMessagesProcessed(TagObs.RecordId, 0);
                                }
                                else
                                {
                                    // Same retry counting as in the pallet branch above; see the
                                    // worked example there.
                                    if (TagObs.PostCode >= 3)
                                    {
                                        TagObs.PostCode = 10;
                                        CabineTRACKCoreService.NotifyMessagesProcessed(TagObs.RecordId, TagObs.PostCode);
                                    }
                                    else
                                    {
                                        TagObs.PostCode = Conversions.ToInteger(Interaction.IIf(TagObs.PostCode < 0,
                                            1, TagObs.PostCode + 1));
                                        CabineTRACKCoreService.UpdateMessagePostCount(TagObs.RecordId,
                                            TagObs.PostCode);
                                    }
                                    TimeOut = 1000;
                                    break;
                                }
                            }

                            // Export 100 run verify observations into SQL
                            foreach (RunVerification RunVer in mUnpostedRunVerifyObservations)
                            {
                                // Unlike tag observations, a failed verification has no retry
                                // counter. It is simply not reported, the rest of this batch is
                                // skipped, and the next wait becomes one second.
                                if (LogRunVerifyObservation(RunVer))
                                {
                                    // Only verifications that were written successfully are
                                    // reported to the core service.
                                    CabineTRACKCoreService.NotifyVerificationsProcessed(RunVer.RecordId);
                                }
                                else
                                {
                                    TimeOut = 1000;
                                    break;
                                }
                            }

                            // Both batches empty means nothing is waiting, so the loop idles for
                            // up to 30 s unless SetNewObservationsAvailable wakes it. The
                            // non-short-circuit & gives the same result as && for two bools.
                            if (mUnpostedTagObservations.Count == 0 & mUnpostedRunVerifyObservations.Count == 0)
                            {
                                TimeOut = 30000;
                            }
                            else if (TimeOut != 1000)   // after a failed export the next try waits a second
                            {
                                // Work was found and nothing failed, so the next pass starts after
                                // about 10 ms and keeps draining the backlog in batches of 100.
                                TimeOut = 10;
                            }
                        }
                        // Returns when either handle is signaled or TimeOut milliseconds pass. The
                        // return value is not used; a shutdown is acted on by the poll at the top
                        // of the next pass.
                        WaitHandle.WaitAny(WaitHandles, TimeOut);
                    }
                } while (NeedsShutdown == false);
                // Runs only after the loop ends. It just logs, and the shared connection in
                // DBManager2 is left as it is.
                ShutdownManager();
            }

        }

        // These methods handle init and shutdown tasks for the manager
        protected void InitManager()
        {
            var connectionString = Globals.ActiveConnString;
            // If this open fails, the IsOpen check at the start of each pass tries again.
            DBManager2.Open(connectionString);
            // Log the init as an info message
            AppLogger.LogMsgUncond(LogLevel.Information, "RFIDExportDBManager initialized...");
        }

        protected void ShutdownManager()
        {
            // Log the shutdown as an info message
            AppLogger.LogMsgUncond(LogLevel.Information, "RFIDExportDBManager is shutting down...");
        }

        // Tag Observation Retrieval
        protected void Retrieve100UnpostedTagObservations()
        {
            // Retrieve 100 tag observations from the core service
            try
            {
                // Cleared first so the previous pass's batch is not carried over. On an exception
                // the list becomes empty, so the export loop finds nothing to post.
                mUnpostedTagObservations = null;
                CabineTRACKCoreService.RetrieveUnpostedTagObservations(100, ref mUnpostedTagObservations);
            }
            catch (Exception ex)
            {
                // Logged at Alert, with the exception passed as a format argument.
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.Retrieve100UnpostedTagObservations Exception {0}", ex);
                mUnpostedTagObservations = new List<TagObservation>();
            }
        }

        /// <summary>
        /// Fetches a single observation through the core service. Any exception is logged at Alert
        /// and turned into a null return, so callers must handle null.
        /// </summary>
        protected TagObservation RetrieveNextUnpostedTagObservation()
        {
            // Retrieve the first (oldest) tag observation
            TagObservation TagObs;
            try
            {
                TagObservation TagObsOut = null;
                CabineTRACKCoreService.RetrieveUnpostedTagObservation(ref TagObsOut);
                TagObs = TagObsOut;
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.RetrieveNextUnpostedTagObservation Exception {0}", ex);
                return null;
            }

            return TagObs;
        }

        // Tag Observation Conversion
        protected RFIDExportRecord TryConvertTagObservationToRFIDExportRecord(TagObservation TagObs)
        {
            // A null observation gives a null record, which LogRFIDExportRecord then rejects.
            if (TagObs == null)
            {
                return null;
            }
            
            try
            {
                // Conversions.ToChar takes the first character of ObsTypeAsString. RsnCode is
                // copied into R2RSN by the object initializer after construction. An exception
                // from either step is logged and gives null.
                var export = new RFIDExportRecord(TagObs.Timestamp, TagObs.TagId, TagObs.RunNumber,
                    Conversions.ToChar(TagObs.ObsTypeAsString), TagObs.Warehouse) { R2RSN = TagObs.RsnCode };
                return export;
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.TryConvertTagObservationToRFIDExportRecord Exception {0}", ex);
                return null;
            }
        }

        // Log the SQL record
        protected bool LogRFIDExportRecord(RFIDExportRecord RFIDExpRec)
        {
            // Validate the RFIDExportRecord
            if (RFIDExpRec == null)
            {
                // Null here comes from a failed conversion. Returning false sends the observation
                // into the caller's retry counting.
                return false;
            }

            try
            {
                // InsertRFIDExportRecord catches its own exceptions. This catch covers anything
                // that escapes it, so the caller only ever sees true or false.
                return DBManager2.InsertRFIDExportRecord(RFIDExpRec);
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.LogRFIDExportRecord Exception {0}", ex);
                return false;
            }
        }

        /// <summary>
        /// Same null check and exception-to-false wrapping as LogRFIDExportRecord, around the
        /// pallet-item insert.
        /// </summary>
        protected bool LogRFIDPalletItem(RFIDPalletItemRecord RFIDRec)
        {
            // Validate the RFIDPalletItemRecord
            if (RFIDRec == null)
            {
                return false;
            }

            try
            {
                return DBManager2.InsertRFIDPalletItemRecord(RFIDRec);
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    $"RFIDExportDBManager.LogRFIDPalletItem Exception {ex}");
                return false;
            }
        }

        // Verification Retrieval
        protected void Retrieve100UnpostedRunVerifyObservations()
        {
            // Retrieve 100 run verifications from the core service
            try
            {
                // Same clearing and empty-list fallback as the tag observation retrieval above.
                mUnpostedRunVerifyObservations = null;
                CabineTRACKCoreService.RetrieveUnpostedRunVerifications(100, ref mUnpostedRunVerifyObservations);
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.Retrieve100UnpostedRunVerifyObservations Exception {0}", ex);
                mUnpostedRunVerifyObservations = new List<RunVerification>();
            }
        }

        /// <summary>
        /// If RunVerificationRecordExists reports a row, that row is updated; otherwise a new one
        /// is inserted. The existence check also returns false on a failed open or an exception, so
        /// those cases fall through to an insert attempt.
        /// </summary>
        protected bool LogRunVerifyObservation(RunVerification RunVer)
        {
            // Validate the RunVerification
            if (RunVer == null)
            {
                return false;
            }

            try
            {
                // Check if record exists, and if so, update it
                if (DBManager2.RunVerificationRecordExists(RunVer))
                {
                    return DBManager2.UpdateRunVerificationRecord(RunVer);
                }

                // Insert the record
                return DBManager2.InsertRunVerificationRecord(RunVer);
            }
            catch (Exception ex)
            {
                AppLogger.LogMsg(LogLevel.Alert,
                    "RFIDExportDBManager.LogRunVerifyObservation Exception {0}", ex);
                return false;
            }
        }

        #endregion

        /// <summary>
        /// Static helper holding one ODBC connection shared by every caller in the process,
        /// together with its status object and backup files. Each write method opens the connection
        /// on demand and binds its parameters. Each insert or update returns true only when exactly
        /// one row is affected.
        /// </summary>
        public class DBManager2
        {
            #region DB Connection Status Delegate

            /// <summary>
            /// Raised by SetStatus only when the shared state actually changes between Running and
            /// Shutdown, with the shared ServiceStatus as its argument.
            /// </summary>
            public static event ServiceStateChangedDelegate DBConnectionStateChange;

            /// <summary>
            /// Single status object updated by opens of the shared connection and by IsDBConnOpen.
            /// Its ErrMsg holds the message from the latest update, which is empty after a
            /// successful open.
            /// </summary>
            private static ServiceStatus mDBConnectionState = new ServiceStatus("Talvonia DB");
            #endregion
            #region DB Connection Fields

            /// <summary>
            /// Remembers whether the last IsDBConnOpen call saw the connection open, so a dropped
            /// connection is logged and reported once rather than on every check. Only IsDBConnOpen
            /// sets it; OpenDBConn leaves it alone.
            /// </summary>
            private static bool PreviouslyConnected = false;
            /// <summary>
            /// Created by the first Open call and reused after that; this class never recreates or
            /// disposes it.
            /// </summary>
            private static Odbc.OdbcConnection mDBConnection;
            #endregion
            #region Public DB Connection Properties

            public static bool IsOpen
            {
                // False before the first Open, and whenever the driver reports any state other
                // than Open, such as Closed or Broken.
                get { return mDBConnection != null && mDBConnection.State == ConnectionState.Open; }
            }
            #endregion
            #region Public DB Connection Methods

            public static void Open(string ConnStr)
            {
                // The connection string is used only when the connection object is first created.
                // Later calls with a different ConnStr reuse the existing object and its original
                // string.
                if (mDBConnection == null)
                {
                    mDBConnection = new Odbc.OdbcConnection(ConnStr);
                }

                if (!IsOpen)
                {
                    var msg = "";
                    // The open result and message are discarded here. The outcome shows through
                    // IsOpen and through the shared status that OpenDBConn updates.
                    OpenDBConn(mDBConnection, ref msg);

                }
            }
#endregion
            #region Database Field Constants
            /// <summary>
            /// Static readonly, so it is resolved once from Globals.CurrentDir when DBManager2 is
            /// first used. Later changes to that directory do not move it.
            /// </summary>
            private static readonly string BackupPath = Path.GetFullPath(Path.Combine(Globals.CurrentDir, "SQLExportLogBackup"));
            #endregion
            #region InsertRFIDExportRecord

            /// <summary>
            /// Writes one export record. On any failure, the record's text is appended to the
            /// failure backup file.
            /// </summary>
            public static bool InsertRFIDExportRecord(RFIDExportRecord RFIDExport)
            {
                // Validate the RFIDExportRecord
                if (RFIDExport == null)
                {
                    return false;
                }

                // default is false until proven true
                bool Result = false;

                // Until the configured stop time passes, every record is also copied to the export
                // backup file before the insert, whether or not the insert then succeeds.
                // BackupToFile still does nothing when backup logging is disabled.
                if (DateTime.Compare(DateTime.Now, App.Configuration.RFIDExportBackupLogStopTime) < 0)
                {
                    BackupExportRecordToFile(RFIDExport);
                }

                try
                {
                    // Open the database if necessary
                    if (!IsDBConnOpen())
                    {
                        string msg = "";
                        // The result of this open is not checked. The IsDBConnOpen test just
                        // before ExecuteNonQuery decides whether the command runs, so a failed
                        // open leaves Result false without an exception.
                        OpenDBConn(mDBConnection, ref msg);
                    }


                    // Write the record to the RFIDExport Table in the database
                    using (var TagObsCmd = new Odbc.OdbcCommand(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(18996),
                        mDBConnection))
                    {
                        // ODBC binds parameters by position, so the order of these Add calls must
                        // match the order of the placeholders in the command text. Reordering them
                        // sends values to the wrong placeholders.
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19232), RFIDExport.Warehouse, 2, true));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19246), RFIDExport.RunNumber, 11, false));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19262), RFIDExport.ItemNumber, 15, false));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19280), RFIDExport.TagId, 40, false));
                        // The same timestamp is bound twice, each time rendered with a different
                        // format string into its own parameter.
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19298), RFIDExport.TimeStamp.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12706)), 8, false));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19316), RFIDExport.TimeStamp.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12726)), 6, false));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19334), RFIDExport.StatusType, false));
                        TagObsCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19350), RFIDExport.R2RSN, false));
                        // Any row count other than exactly 1 counts as failure.
                        if (IsDBConnOpen())
                            Result = (TagObsCmd.ExecuteNonQuery() == 1);
                    }
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsg(LogLevel.Alert,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19366), ex);
                }

                // Failure here covers a closed connection, a row count other than 1, or a caught
                // exception; each adds one line to the failure backup file.
                if (!Result)
                {
                    BackupLogRecordFailureToFile(string.Format(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19472), RFIDExport));
                }

                return Result;
            }
            #endregion
            #region InsertRFIDPalletItemRecord
            /// <summary>
            /// Same flow as InsertRFIDExportRecord, but with no pre-insert backup copy; only
            /// failures are written to a file.
            /// </summary>
            public static bool InsertRFIDPalletItemRecord(RFIDPalletItemRecord RFIDRec)
            {
                // Validate the RFIDPalletItemRecord
                if (RFIDRec == null)
                {
                    return false;
                }

                // default is false until proven true
                bool Result = false;

                try
                {
                    // Open the database if necessary
                    if (!IsDBConnOpen())
                    {
                        string msg = "";
                        OpenDBConn(mDBConnection, ref msg);

                    }


                    // Write the record to the database
                    using (
                        var PalletItemCmd = new Odbc.OdbcCommand(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19504),
                            mDBConnection))
                    {
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19794), 
                            RFIDRec.TagId, 40, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19812),
                            RFIDRec.Warehouse, 2, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19826),
                            RFIDRec.StationNumber, 5, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19844), 
                            RFIDRec.ItemNumber, 15, false));
                        // SkidNumber and OrderNumber use the shorter AsOdbcParameter overload
                        // without the extra arguments.
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19862), 
                            RFIDRec.SkidNumber));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19880), 
                            RFIDRec.OrderNumber));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19898), 
                            RFIDRec.ShipTo, 6, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19916), 
                            RFIDRec.UserId, 10, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19934), 
                            RFIDRec.CreateTime.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12706)), 8, false));
                        PalletItemCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19952), 
                            RFIDRec.CreateTime.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12726)), 6, false));
                        if (IsDBConnOpen())
                            Result = (PalletItemCmd.ExecuteNonQuery() == 1);
                    }
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsg(LogLevel.Alert,
                        $"Exception in RFIDExportDBManager.InsertRFIDPalletItemRecord\n{ex}");
                }

                if (!Result)
                {
                    BackupLogRecordFailureToFile(string.Format(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19472), RFIDRec));
                }

                return Result;
            }
            #endregion
            #region InsertRunVerificationRecord

            /// <summary>
            /// Unlike the two inserts above, Result starts true and is replaced by OpenDBConn's
            /// result when the connection was closed. The command runs only if that open succeeded,
            /// and no IsDBConnOpen check precedes ExecuteNonQuery.
            /// </summary>
            public static bool InsertRunVerificationRecord(RunVerification RunVer)
            {
                // Validate the RunVerification
                if (RunVer == null)
                {
                    return false;
                }

                // true unless opening the connection or the insert fails
                bool Result = true;

                try
                {
                    // Open the database if necessary
                    if (!IsDBConnOpen())
                    {
                        string msg = "";
                        Result = OpenDBConn(mDBConnection, ref msg);

                    }


                    // Check the status of the database connection
                    if (Result)
                    {
                        // Write the record to the database
                        using (
                            var RunVerCmd = new Odbc.OdbcCommand(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20084),
                                mDBConnection))
                        {
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19812), RunVer.Warehouse, 2, true));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20326), RunVer.RunNumber, 11, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20344), RunVer.CreateDate.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12706)), 8, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20362), RunVer.CreateDate.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12726)), 6, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20380), RunVer.RunQty));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20398), RunVer.NumberGood));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20416), RunVer.NumberBad));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20434), RunVer.CreateUser));
                            Result = (RunVerCmd.ExecuteNonQuery() == 1);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Forced to false because Result may still hold its starting true when the
                    // exception is thrown.
                    Result = false;
                    AppLogger.LogMsg(LogLevel.Alert,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20452), ex);
                }

                if (!Result)
                {
                    // The failure line wraps the verification's ToString text between two fixed
                    // strings.
                    BackupLogRecordFailureToFile(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20568) + RunVer + bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20588));
                }

                return Result;
            }
            #endregion
            #region UpdateRunVerificationRecord

            /// <summary>
            /// Same structure as InsertRunVerificationRecord with the same values, but warehouse
            /// and run number are bound last. Because binding is positional, this order must follow
            /// this command's own placeholders.
            /// </summary>
            public static bool UpdateRunVerificationRecord(RunVerification RunVer)
            {
                // Validate the RunVerification
                if (RunVer == null)
                {
                    return false;
                }

                // true unless opening the connection or the update fails
                bool Result = true;

                try
                {
                    // Open the database if necessary
                    if (!IsDBConnOpen())
                    {
                        string msg = "";
                        Result = OpenDBConn(mDBConnection, ref msg);

                    }


                    // Check the status of the database connection
                    if (Result)
                    {
                        // Update the record in the database
                        using (
                            var RunVerCmd = new Odbc.OdbcCommand(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20598),
                                mDBConnection))
                        {
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20344), RunVer.CreateDate.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12706)), 8, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20362), RunVer.CreateDate.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(12726)), 6, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20380), RunVer.RunQty));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20398), RunVer.NumberGood));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20416), RunVer.NumberBad));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20434), RunVer.CreateUser));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19812), RunVer.Warehouse, 2, true));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20326), RunVer.RunNumber, 11, false));
                            Result = (RunVerCmd.ExecuteNonQuery() == 1);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Result = false;
                    AppLogger.LogMsg(LogLevel.Alert,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20842), ex);
                }

                if (!Result)
                {
                    BackupLogRecordFailureToFile(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20568) + RunVer + bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20588));
                }

                return Result;
            }
            #endregion
            #region RunVerificationRecordExists

            /// <summary>
            /// Returns true when the command's scalar result is at least 1. A failed open or an
            /// exception returns false, which LogRunVerifyObservation reads as no row and answers
            /// with an insert. Nothing is written to a backup file here.
            /// </summary>
            public static bool RunVerificationRecordExists(RunVerification RunVer)
            {
                // Validate the RunVerification
                if (RunVer == null)
                {
                    return false;
                }

                // true unless opening the connection fails
                bool Result = true;

                try
                {
                    // Open the database if necessary
                    if (!IsDBConnOpen())
                    {
                        string msg = "";
                        Result = OpenDBConn(mDBConnection, ref msg);

                    }


                    // Check the status of the database connection
                    if (Result)
                    {
                        // Check whether the record exists in the database
                        using (
                            var RunVerCmd = new Odbc.OdbcCommand(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20958),
                                mDBConnection))
                        {
                            // Only warehouse and run number are bound, the same two values the
                            // update binds last.
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(19812), 
                                RunVer.Warehouse, 2, false));
                            RunVerCmd.Parameters.Add(Data.ODBCConnectionManager.AsOdbcParameter(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(20326),
                                RunVer.RunNumber, 11, false));
                            // A late-bound comparison, so the runtime type of the boxed scalar
                            // decides how it is compared with 1.
                            Result = Operators.ConditionalCompareObjectGreaterEqual(RunVerCmd.ExecuteScalar(), 1, false);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Result = false;
                    AppLogger.LogMsg(LogLevel.Alert,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21100), ex);
                }

                return Result;
            }
            #endregion
            #region Fail2File Methods

            /// <summary>
            /// Reports whether the shared connection is open and watches for drops. The first
            /// closed result after an open one logs an Alert and sets the shared status to
            /// Shutdown; later closed results stay quiet until the connection is seen open again.
            /// Example: the checks open, open, closed, closed give one log entry and one status
            /// change, both at the third call.
            /// </summary>
            private static bool IsDBConnOpen()
            {
                if (!IsOpen)
                {
                    if (PreviouslyConnected)
                    {
                        AppLogger.LogMsg(LogLevel.Alert, bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21238));
                        SetStatus(mDBConnectionState, false, null);
                    }

                    PreviouslyConnected = false;
                }
                else
                {
                    PreviouslyConnected = true;
                }

                // Returns the value just stored, which equals IsOpen at the moment of the check.
                return PreviouslyConnected;
            }

            /// <summary>
            /// Called before the database insert, so the export backup file also holds records that
            /// were later inserted successfully.
            /// </summary>
            private static void BackupExportRecordToFile(RFIDExportRecord Rec)
            {
                BackupToFile(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21342), Rec.ToString());
            }

            /// <summary>
            /// Writes to a file separate from the export backup copies, so failures can be found on
            /// their own.
            /// </summary>
            private static void BackupLogRecordFailureToFile(string FailRec)
            {
                BackupToFile(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21366), FailRec);
            }

            /// <summary>
            /// Appends LogRec as one UTF-8 line to a file under BackupPath. The file name joins
            /// FileName with the current time in a fixed format, so a new file starts whenever that
            /// formatted text changes. Returns at once when RFIDExportBackupLogEnabled is false.
            /// </summary>
            private static void BackupToFile(string FileName, string LogRec)
            {
                if (App.Configuration.RFIDExportBackupLogEnabled == false)
                {
                    return;
                }

                try
                {
                    // CreateDirectory also creates missing parent folders and does nothing if the
                    // folder already exists.
                    if (Directory.Exists(BackupPath) == false)
                    {
                        Directory.CreateDirectory(BackupPath);
                    }

                    var FullPath = Path.Combine(BackupPath, FileName + bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21400) + DateTime.Now.ToString(bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21410)) + bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21434));
                    // The true argument opens the file in append mode and creates it if it is
                    // missing. The using block closes the file after each line, so every call
                    // opens and closes it.
                    using (var sw = new StreamWriter(FullPath, true, Encoding.UTF8))
                    {
                        sw.WriteLine(LogRec);
                    }
                }
                catch (Exception ex)
                {
                    // Backup errors are logged at Noisy level and swallowed, so a file problem
                    // never changes the result of the database write that called this.
                    AppLogger.LogMsg(LogLevel.Noisy,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21446) + ex.Message);
                }
            }
            #endregion

            #region DB Connection Methods
            
            /// <summary>
            /// Opens the given connection and returns whether it ended up in the Open state. errMsg
            /// receives the exception message on failure and is left untouched on success. Open on
            /// an already open OdbcConnection throws InvalidOperationException, which lands in the
            /// catch and returns false, so callers check the state first.
            /// </summary>
            internal static bool OpenDBConn(Odbc.OdbcConnection conn, [Optional] [DefaultParameterValue("")] ref string errMsg)
            {
                var result = false;

                try
                {
                    conn.Open();
                    // Reads the state after Open rather than assuming the call succeeded.
                    result = conn.State == ConnectionState.Open;
                }
                catch (Exception ex)
                {
                    result = false;
                    errMsg = ex.Message;
                    AppLogger.LogMsg(LogLevel.Noisy,
                        bqPHZg8UgLTUTA2vnh.rGEd1ajW6vdv2b6RNi.iU3pTr0RFS(21540), ex.Message);
                }
                // Only the export connection's own open changes the shared status
                if (conn == mDBConnection)
                {
                    SetStatus(mDBConnectionState, result, errMsg);
                }

                return result;
            }
            
            /// <summary>
            /// Tests a connection string with a temporary connection that the using block disposes.
            /// That object is not mDBConnection, so the test leaves the shared status and event
            /// untouched. Returns the bool boxed as object.
            /// </summary>
            internal static object PingDBConn(string connStr)
            {
                bool result = false;
                using (var dbConn = new Odbc.OdbcConnection(connStr)) 
                {
                    var errMsg = "";
                    result = OpenDBConn(dbConn, ref errMsg);
                }
                    return result;
            }
            
            /// <summary>
            /// Maps the flag to Running or Shutdown, so the Unknown starting value is always
            /// overwritten. ErrMsg is updated on every call, even when the state does not change.
            /// </summary>
            private static void SetStatus(ServiceStatus status, bool isConnected, string errMsg)
            {
                var newState = ServiceStatus.ServiceState.Unknown;
                status.ErrMsg = errMsg;
                
                if (isConnected)
                {
                    newState = ServiceStatus.ServiceState.Running;
                }
                else
                {
                    newState = ServiceStatus.ServiceState.Shutdown;
                }

                // The event fires only on a real change, so repeated failed opens raise one
                // notification rather than one per attempt.
                if (status.State != newState)
                {
                    status.State = newState;
                    // The handler list is copied to a local before the null check, so a subscriber
                    // removed on another thread between the check and the call cannot cause a
                    // NullReferenceException.
                    var eventDelgt = DBConnectionStateChange;
                    if (eventDelgt != null)
                    {
                        eventDelgt(status);
                    }
                }
            }
            #endregion
        }
  }
}
