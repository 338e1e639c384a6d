using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

using System.Threading;
using System.Timers;
using Microsoft.VisualBasic;

using RenleTro.Logger;
using RenleTro.NAAP;
using RenleTro.Utility;
using RenleTro.RFID.EPCglobal;
using RenleTro.CabineTRACK.PRITAVIK.Comm;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;

namespace CabineTRACK.Talvonia.Core
{
	public class StationManager : RenleTro.Threading.ThreadManager
	{
		public delegate void StationConnectionStatusChangedDelegate(StationInfo StnInfo);
		public delegate void StationStatusChangedDelegate(StationInfo StnInfo);
		public delegate void StationUpdateDelegate(StationInfo StnInfo);

		private StationChangedDelegate StationChangedEvent;
		public event StationChangedDelegate StationChanged
		{
			add
			{
				StationChangedDelegate origEvent = StationChangedEvent;
				StationChangedDelegate modEvent;
				StationChangedDelegate tmpDelegate;

				do
				{
					modEvent = origEvent;
					tmpDelegate = (StationChangedDelegate)Delegate.Combine(modEvent, value);
					origEvent = Interlocked.CompareExchange(ref StationChangedEvent, tmpDelegate, modEvent);
				}
				while (origEvent != modEvent);
			}
			remove
			{
				StationChangedDelegate origEvent = StationChangedEvent;
				StationChangedDelegate modEvent;
				StationChangedDelegate tmpDelegate;

				do
				{
					modEvent = origEvent;
					tmpDelegate = (StationChangedDelegate)Delegate.Remove(modEvent, value);
					origEvent = Interlocked.CompareExchange(ref StationChangedEvent, tmpDelegate, modEvent);
				}
				while (origEvent != modEvent);
			}
		}

		private const int DATA_PACKET_QUEUE_SIZE = 50000;
		private const int STATION_CHK_TIME_MS = 45 * 1000;

		protected static StationManager mStnMgr = new StationManager();
		protected bool mShutdownInProgress = false;

		protected RFIDExportDBManager mRFIDExportDBMgr;
		protected List<StationInfo> mStnInfoList;

		protected System.Net.Sockets.TcpListener mTcpListener;
		protected RenleTro.NAAP.Listener mNAAPListener;

		protected ManualResetEvent mUpdateStationList;
		protected ManualResetEvent mCheckForIdleStationsEvent;

		protected System.Timers.Timer mCheckForIdleStationsTimer;

		protected BlockingQueue<object> mDataQueue;

		public StationManager()
			: base()
		{
			mStnInfoList = new List<StationInfo>();

			mUpdateStationList = new ManualResetEvent(false);
			mCheckForIdleStationsEvent = new ManualResetEvent(false);
		}

		public static StationManager GetInstance()
		{
			return mStnMgr;
		}

		public List<StationInfo> GetStationList()
		{
			List<StationInfo> retVal = new List<StationInfo>();

			lock (mStnInfoList)
			{
				retVal.AddRange(mStnInfoList);
			}

			return retVal;
		}

		public void UpdateStationList()
		{
			mUpdateStationList.Set();
		}

		public override string Name { get { return "Station Manager"; } }

		protected override void ThreadMain()
		{
			bool shutdown = false;
			bool mgrInit = false;

			//Initialize the station manager
			while (!mgrInit && !shutdown)
			{
				// returns true if initialization is successful                    
				mgrInit = InitManager();

				// if initialization was not successful, wait 5 seconds and retry
				if (!mgrInit && ShutdownEvent.WaitOne(5000, false))
				{
					shutdown = true; // got shut down request while initializing. do so.
				}
			}

			// Nothing was started when the stop came before the manager was up
			if (shutdown)
			{
				return;
			}

			//Main loop of the station manager
			WaitHandle[] handles = { mDataQueue.WaitDequeue, mUpdateStationList, mCheckForIdleStationsEvent, ShutdownEvent };

			while (!shutdown)
			{
				// if there are packets in the queue
				// dequeue a packet and handle it
				if (!mDataQueue.IsEmpty)
				{
					OnDataPacketReceived(mDataQueue.Dequeue());
				}
				else if (mUpdateStationList.WaitOne(0, false))
				{
					//The next cycle will handle the updates.
					mUpdateStationList.Reset();
					ResetAllStations();
				}
				else if (mCheckForIdleStationsEvent.WaitOne(0, false))
				{
					// This is usually error condition handling
					// Check the stations for how long it has been since
					// the status updates have come in. If longer
					// than the maximum time, we need to check for
					// any messages we might be missing.
					mCheckForIdleStationsEvent.Reset();
					CheckForIdleStations();
				}
				else
				{
					// Check if we are being asked to shut down
					if (ShutdownEvent.WaitOne(0, false))
					{
						shutdown = true;
						break;
					}

					//Since we have no un-handled items; we just wait until
					//one of the incoming events occurs.
					WaitHandle.WaitAny(handles);
				}
			}

			//Shut down the manager and cleanup.
			ShutdownManager();
		}

		/// <summary>
		/// Initializes and restarts if neccessary when 
		/// something goes wrong below. Sets up
		/// main socket listener and starts handling
		/// client connection requests
		/// </summary>
		/// <returns></returns>
		protected bool InitManager()
		{
			bool initSuccess = false;

			initSuccess = false;
			AppLogger.LogMsgUncond(LogLevel.Info, "Station Manager starting initialization...");

			//This is where we keep the packets that
			//are sent from the stations until they are 
			//saved to the database by the DBMgr
			mDataQueue = new BlockingQueue<object>(DATA_PACKET_QUEUE_SIZE);

			// Initializes the data structures and network resources we care about
			if (!InitializeAllStations())
			{
				mDataQueue = null;
				initSuccess = false;
				return initSuccess;
			}

			// Initialize the Database Manager    
			mRFIDExportDBMgr = new RFIDExportDBManager();
			mRFIDExportDBMgr.Start();

			// Initialize the local Listeners
			mNAAPListener = new Listener(IPAddress.Any, App.Configuration.ListenPort);
			mNAAPListener.Start();
			mNAAPListener.BeginAcceptSession(mNAAPListener_AsyncCallback, mNAAPListener);

			mTcpListener = new System.Net.Sockets.TcpListener(IPAddress.Any, (App.Configuration.ListenPort + 1));
			mTcpListener.Start();
			mTcpListener.BeginAcceptSocket(mTcpListener_AsyncCallback, mTcpListener);

			CabineTRACKCoreService.ClientStatusUpdate += new CabineTRACKCoreService.ClientStatusUpdatedDelegate(CabineTRACKCoreService_ClientStatusUpdate);
			CabineTRACKCoreService.ClientTagObsReceived += new CabineTRACKCoreService.ClientTagObsReceivedDelegate(CabineTRACKCoreService_ClientTagObsReceived);
			CabineTRACKCoreService.ClientConnectionChanged += new CabineTRACKCoreService.ClientConnectionChangeDelegate(CabineTRACKCoreService_ClientConnectionChanged);

			mCheckForIdleStationsTimer = new System.Timers.Timer(STATION_CHK_TIME_MS);
			mCheckForIdleStationsTimer.AutoReset = true;

			mCheckForIdleStationsTimer.Enabled = true;
			mCheckForIdleStationsTimer.Elapsed += new ElapsedEventHandler(mCheckForIdleStationsTimer_Elapsed);

			initSuccess = true;
			return initSuccess;
		}

		/// <summary>
		/// shuts down all the stations that are currently
		/// connected. Started when a shutdown notice is received.
		/// </summary>
		protected void ShutdownManager()
		{
			mShutdownInProgress = true;

			CabineTRACKCoreService.ClientStatusUpdate -= new CabineTRACKCoreService.ClientStatusUpdatedDelegate(CabineTRACKCoreService_ClientStatusUpdate);
			CabineTRACKCoreService.ClientTagObsReceived -= new CabineTRACKCoreService.ClientTagObsReceivedDelegate(CabineTRACKCoreService_ClientTagObsReceived);
			CabineTRACKCoreService.ClientConnectionChanged -= new CabineTRACKCoreService.ClientConnectionChangeDelegate(CabineTRACKCoreService_ClientConnectionChanged);

			mCheckForIdleStationsTimer.Dispose();

			mNAAPListener.Stop();
			mTcpListener.Stop();

			// Tell all the connections to stop
			CloseAllStations();

			// Wait until the DB thread is shut down
			mRFIDExportDBMgr.Shutdown();
			RemoveAllStations();

			AppLogger.LogMsgUncond(LogLevel.Info, "Station Manager Shutdown Complete.");
		}

		// This callback occurs when a new socket is connected to the station manager.        
		protected void mTcpListener_AsyncCallback(IAsyncResult ar)
		{
			if (!mShutdownInProgress)
			{
				//The async state must be a TCP Listener -- if it isn't we are finished.
				if (ar.AsyncState is System.Net.Sockets.TcpListener)
				{
					System.Net.Sockets.TcpListener MyTcpListener = (System.Net.Sockets.TcpListener)ar.AsyncState;

					if (MyTcpListener != null && MyTcpListener.Server != null && MyTcpListener.Server.IsBound)
					{
						try
						{
							System.Net.Sockets.Socket MyClient = MyTcpListener.EndAcceptSocket(ar);
							NewStationControl(new StationCommXml(MyClient));
						}
						catch (Exception x)
						{
							AppLogger.LogMsg(LogLevel.Error, "ERROR accepting station connection. ({0})", x);
						}

						try
						{
							MyTcpListener.BeginAcceptSocket(mTcpListener_AsyncCallback, mTcpListener);
						}
						catch (Exception x)
						{
							AppLogger.LogMsg(LogLevel.Error, "ERROR accepting station connection. ({0})", x);
						}
					}
				}
			}
		}

		/// <summary>
		///  This callback occurs when a new NAAP based
		/// station is connected to the station manager.
		/// </summary>
		/// <param name="ar"></param>
		protected void mNAAPListener_AsyncCallback(IAsyncResult ar)
		{
			if (!mShutdownInProgress)
			{
				//The async state must be a NAAP Listener -- if it isn't we are finished.
				if (ar.AsyncState is RenleTro.NAAP.Listener)
				{
					RenleTro.NAAP.Listener myNaapListener = (RenleTro.NAAP.Listener)ar.AsyncState;

					if (myNaapListener != null && myNaapListener.Server != null && myNaapListener.Server.IsBound)
					{
						try
						{
							RenleTro.NAAP.Session NAAPSession = myNaapListener.EndAcceptSession(ar);
							NewStationControl(new StationCommNAAPv2(NAAPSession));
						}
						catch (Exception x)
						{
							AppLogger.LogMsg(LogLevel.Error, "ERROR accepting station connection. ({0})", x);
						}

						try
						{
							myNaapListener.BeginAcceptSession(mNAAPListener_AsyncCallback, myNaapListener);
						}
						catch (Exception x)
						{
							AppLogger.LogMsg(LogLevel.Error, "ERROR accepting station connection. ({0})", x);
						}
					}
				}
			}
		}

		protected void NewStationControl(RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationComm StnComm)
		{
			try
			{
				string IPAdrs = StnComm.RemoteIPAddress;
				StationInfo StnInfo = LookupStationByIPAddress(IPAdrs);

				if (StnInfo != null)
				{
					AppLogger.LogMsg(LogLevel.Info, "Station '{0}' is connecting from IP Address '{1}'...", new object[] { StnInfo.StnMaster.Name, IPAdrs });

					if (StnInfo.StnCtrl != null)
					{
						StnInfo.StnCtrl.SetStationComm(StnComm);
					}
					else
					{
						StnInfo.StnCtrl = new StationControl(StnComm, StnInfo.StnMaster, mDataQueue);
						StnInfo.StnCtrl.Start();
					}
				}
				else
				{
					// We have no idea who is connecting; just
					// get rid of them.
					StnComm.Shutdown();
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR processing station connection. ({0})", x);
			}
		}

		/// <summary>
		/// return a boolean indicating whether or not 
		/// we were able to initalize the stations
		/// </summary>
		/// <returns></returns>
		protected bool InitializeAllStations()
		{
			bool retVal = false;

			try
			{
				List<StationMaster> StnList = DBManager.GetStationList();

				if (StnList.Count > 0)
				{
					mStnInfoList = new List<StationInfo>();

					foreach (StationMaster myStnMaster in StnList)
					{
						StationInfo NewStnInfo = new StationInfo(myStnMaster);
						mStnInfoList.Add(NewStnInfo);

						StationChangedDelegate myEvent = StationChangedEvent;

						if (myEvent != null)
						{
							myEvent(StationEventType.StationAdded, NewStnInfo);
						}
					}

					retVal = true;
				}
				else
				{
					retVal = false;
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR processing initial stations. ({0})", x);
				retVal = false;
			}

			return retVal;
		}

		/// <summary>
		/// re-arranges all stations -- creating, destroying and
		/// updating all stations registered with the station
		/// manager.
		/// </summary>
		protected void ResetAllStations()
		{
			try
			{
				lock (mStnInfoList)
				{
					List<StationMaster> myStnList = DBManager.GetStationList();

					List<StationInfo> myPendingDelList = new List<StationInfo>();

					foreach (StationInfo myStnInfo in mStnInfoList)
					{
						bool FoundIt = false;

						foreach (StationMaster myCurStnMaster in myStnList)
						{
							if (String.Compare(myCurStnMaster.IPAddress, myStnInfo.UniqueID, false) == 0)
							{
								//Only update the station information if there are changes.
								if (myCurStnMaster != myStnInfo.StnMaster)
								{
									myStnInfo.StnMaster.Name = myCurStnMaster.Name;
									myStnInfo.StnMaster.Description = myCurStnMaster.Description;
									myStnInfo.StnMaster.StationAlias = myCurStnMaster.StationAlias;

									if (myStnInfo.StnCtrl != null)
										myStnInfo.StnCtrl.UpdateStationMaster(myStnInfo.StnMaster);

									StationChangedDelegate myEvent = StationChangedEvent;
									if (myEvent != null)
									{
										myEvent(StationEventType.StationUpdated, myStnInfo);
									}
								}

								FoundIt = true;
								break;
							}
						}

						if (FoundIt == false)
						{
							myPendingDelList.Add(myStnInfo);
						}
					}

					//inner FOR EACH loop missed something -- get rid of it.						
					foreach (StationInfo myStnInfo in myPendingDelList)
					{
						if (myStnInfo.StnCtrl != null)
						{
							myStnInfo.StnCtrl.Shutdown();
							myStnInfo.StnCtrl = null;
						}

						mStnInfoList.Remove(myStnInfo);

						StationChangedDelegate myEvent = StationChangedEvent;
						if (myEvent != null)
						{
							myEvent(StationEventType.StationRemoved, myStnInfo);
						}
					}

					//outer FOR EACH loop missed something -- get it.
					foreach (StationMaster myStnMaster in myStnList)
					{
						bool FoundIt = false;

						foreach (StationInfo myStnInfo in mStnInfoList)
						{
							if (String.Compare(myStnMaster.IPAddress, myStnInfo.UniqueID, false) == 0)
							{
								FoundIt = true;
								break;
							}
						}

						if (FoundIt == false)
						{
							StationInfo newStnInfo = new StationInfo(myStnMaster);
							mStnInfoList.Add(newStnInfo);

							StationChangedDelegate myEvent = StationChangedEvent;
							if (myEvent != null)
							{
								myEvent(StationEventType.StationAdded, newStnInfo);
							}
						}
					}
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR resetting station configurations. ({0})", x);
			}
		}

		/// <summary>
		/// Stop all connection/agent threads for
		/// all stations managed by this manager.
		/// </summary>
		protected void CloseAllStations()
		{
			try
			{
				lock (mStnInfoList)
				{
					//For the shutdown sequence; station manager gets kicked off because it is searching for connections...and we have shut the listeners down.
					//However if the connection is not connected to a station it stays hanging around...so we send shut them all down -- if the tcp conn is removed it gets cleaned up.
					foreach (StationInfo myStnInfo in mStnInfoList)
					{
						if (myStnInfo.StnCtrl != null)
						{
							AppLogger.LogMsg(LogLevel.Info, "Attempting to shutdown Station Control thread for station '{0}'.", myStnInfo.StnCtrl.Name);
							myStnInfo.StnCtrl.ShutdownWithWait(-1);
						}
					}
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR closing all stations. ({0})", x);
			}
		}

		protected void RemoveAllStations()
		{
			lock (mStnInfoList)
			{
				while (mStnInfoList.Count > 0)
				{
					StationChangedDelegate myEvent = StationChangedEvent;
					if (myEvent != null)
					{
						myEvent(StationEventType.StationRemoved, mStnInfoList[0]);
					}

					mStnInfoList.RemoveAt(0);
				}
			}
		}

		/// <summary>
		/// return the station info object (if any) assigned to 
		/// a particlar station base on the IP address passed in.
		/// </summary>
		/// <param name="IPAdrs"></param>
		/// <returns></returns>
		protected StationInfo LookupStationByIPAddress(string IPAdrs)
		{
			try
			{
				try
				{
					IPAdrs = System.Net.IPAddress.Parse(IPAdrs).ToString();
				}
				catch (Exception)
				{
					IPAdrs = System.Net.IPAddress.None.ToString();
				}

				lock (mStnInfoList)
				{
					foreach (StationInfo myStnInfo in mStnInfoList)
					{
						if (String.Compare(myStnInfo.StnMaster.IPAddress, IPAdrs, false) == 0)
						{
							return myStnInfo;
						}
					}
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR occurred looking up station by IP Address. ({0})", x);
			}

			return null;
		}

		protected void OnDataPacketReceived(object DataPkt)
		{
			if (DataPkt != null)
			{
				try
				{
					if (DataPkt is TagObservation)
					{
						OnTagObservation((TagObservation)DataPkt);
					}
					else if (DataPkt is RunVerification)
					{
						OnRunVerification((RunVerification)DataPkt);
					}
					else if (DataPkt is StationStatusEvent)
					{
						OnStationStatusEvent((StationStatusEvent)DataPkt);
					}
					else
					{
						OnUnknownDataPacket(DataPkt);
					}
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR processing data packet. ({0})", x);
				}
			}

		}

		protected void OnTagObservation(TagObservation TagObs)
		{
			if (TagObs != null)
			{
				try
				{
					LogTagObservation(TagObs);
					mRFIDExportDBMgr.SetNewObservationsAvailable();
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR processing tag observation packet. ({0})", x);
				}
			}
		}

		protected void OnRunVerification(RunVerification RunVer)
		{
			if (RunVer != null)
			{
				try
				{
					LogRunVerification(RunVer);
					mRFIDExportDBMgr.SetNewObservationsAvailable();
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR processing tag observation packet. ({0})", x);
				}
			}
		}

		protected void OnStationStatusEvent(StationStatusEvent StnStatusEvent)
		{
			if (StnStatusEvent != null)
			{
				try
				{
					StationInfo StnInfo = LookupStationByIPAddress(StnStatusEvent.StnMaster.IPAddress);

					if (StnInfo != null)
					{
						StnInfo.StnStatus = StnStatusEvent.NewStatus;
						LogStationStatusEvent(StnStatusEvent);

						if (StnStatusEvent.IsEnabledChanged | StnStatusEvent.IsRunningChanged | StnStatusEvent.ReaderOnLineChanged)
						{
							StationChangedDelegate myEvent = StationChangedEvent;
							if (myEvent != null)
							{
								myEvent(StationEventType.StationStatusUpdated, StnInfo);
							}
						}

						if (StnStatusEvent.IsOnLineChanged)
						{
							StationChangedDelegate myEvent = StationChangedEvent;
							if (myEvent != null)
							{
								myEvent(StationEventType.StationConnectionStatusChanged, StnInfo);
							}
						}

						SendStatusChangedEmail(StnStatusEvent);
					}
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR processing station status packet. ({0})", x);
				}
			}
		}

		protected void OnUnknownDataPacket(object DataPkt)
		{
			if (DataPkt != null)
			{
				try
				{
					string DataPktTypeName = DataPkt.ToString();

					if (DataPktTypeName.Length > 100)
					{
						DataPktTypeName = DataPktTypeName.Substring(0, 100);
					}

					AppLogger.LogMsg(LogLevel.Debug, "Received unknown data event of type '{0}'.", new object[] { DataPktTypeName });
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR processing unknown data packet. ({0})", x);
				}
			}
		}

		protected void CheckForIdleStations()
		{
			try
			{
				DateTime CompareDt = System.DateTime.Now.AddSeconds((-1) * (STATION_CHK_TIME_MS / 1000));

				lock (mStnInfoList)
				{
					foreach (StationInfo myStnInfo in mStnInfoList)
					{
						// Look for all connections that don't have an agent thread,
						// where the last comm was longer ago than the allowable time.
						//
						// This way we can mark the station as 'Offline'.
						if (myStnInfo.StnCtrl == null && DateTime.Compare(myStnInfo.LastTxTime, System.DateTime.MinValue) != 0 && (myStnInfo.LastTxTime.CompareTo(CompareDt)) <= 0)
						{
							StationStatus NewStatus = new StationStatus();
							NewStatus.Copy(myStnInfo.StnStatus);
							NewStatus.IsOnLine = false;

							OnStationStatusUpdate(myStnInfo, NewStatus);
						}
					}
				}
			}
			catch (Exception x)
			{
				AppLogger.LogMsg(LogLevel.Error, "ERROR checking for idle TCP connections. ({0})", x);
			}
		}

		protected void LogTagObservation(TagObservation TagObs)
		{
			if (TagObs != null)
			{
				try
				{
					if (String.IsNullOrWhiteSpace(TagObs.Warehouse))
					{
						TagObs.Warehouse = App.Configuration.DefaultWareHouse;
					}

					CabineTRACKCoreService.LogTagObservationRecord(TagObs);
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR logging Tag Observation. ({0})", x);
				}
			}
		}

		protected void LogRunVerification(RunVerification RunVer)
		{

			if (RunVer != null)
			{
				try
				{
					if (RFIDExportDBManager.DBManager2.RunVerificationRecordExists(RunVer))
					{
						RFIDExportDBManager.DBManager2.UpdateRunVerificationRecord(RunVer);
					}
					else
					{
						RFIDExportDBManager.DBManager2.InsertRunVerificationRecord(RunVer);
					}
				}
				catch (Exception x)
				{
					AppLogger.LogMsg(LogLevel.Error, "ERROR logging Run Verification. ({0})", x);
				}
			}
		}

		protected void LogStationStatusEvent(StationStatusEvent StnStatusEvent)
		{
			string LogMsg;

			if (StnStatusEvent.IsOnLineChanged)
			{
				if (StnStatusEvent.NewStatus.IsOnLine)
				{
					LogMsg = String.Format("Station '{0}' has gone on-line.", StnStatusEvent.StnMaster.Name);
				}
				else
				{
					LogMsg = String.Format("Station '{0}' has gone off-line.", StnStatusEvent.StnMaster.Name);
				}

				AppLogger.LogMsg(LogLevel.Info, LogMsg);
			}

			if (StnStatusEvent.IsEnabledChanged)
			{
				if (StnStatusEvent.NewStatus.IsEnabled)
				{
					LogMsg = String.Format("Station '{0}' has been enabled.", StnStatusEvent.StnMaster.Name);
				}
				else
				{
					LogMsg = String.Format("Station '{0}' has been disabled.", StnStatusEvent.StnMaster.Name);
				}

				AppLogger.LogMsg(LogLevel.Info, LogMsg);
			}

			if (StnStatusEvent.IsRunningChanged)
			{
				if (StnStatusEvent.NewStatus.IsRunning)
				{
					LogMsg = String.Format("Station '{0}' is running.", StnStatusEvent.StnMaster.Name);
				}
				else
				{
					LogMsg = String.Format("Station '{0}' is not running.", StnStatusEvent.StnMaster.Name);
				}

				AppLogger.LogMsg(LogLevel.Info, LogMsg);
			}

			if (StnStatusEvent.ReaderOnLineChanged)
			{
				if (StnStatusEvent.NewStatus.ReaderIsOnLine)
				{
					LogMsg = String.Format("Station '{0}' RFID reader connection is on-line.", StnStatusEvent.StnMaster.Name);
				}
				else
				{
					LogMsg = String.Format("Station '{0}' RFID reader connection is off-line.", StnStatusEvent.StnMaster.Name);
				}
				AppLogger.LogMsg(LogLevel.Info, LogMsg);
			}
		}

		protected void OnStationStatusUpdate(StationInfo StnInfo, StationStatus NewStnStatus)
		{
			if (NewStnStatus != null)
			{
				StationStatusEvent Event = new StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus);
				StnInfo.StnStatus.Copy(NewStnStatus);

				if (Event.AnyStateChanges())
				{
					OnStationStatusEvent(Event);
				}
			}
		}

		private void CabineTRACKCoreService_ClientStatusUpdate(StationMaster myStnMaster, StationStatus myStnStatus)
		{
			StationInfo stnInfo = LookupStationByIPAddress(myStnMaster.IPAddress);

			if (stnInfo != null)
			{
				stnInfo.StnMaster = myStnMaster;
				stnInfo.LogTransaction("IN - SERVICE");

				myStnStatus.IsOnLine = true;
				OnStationStatusUpdate(stnInfo, myStnStatus);
			}
			else
			{
				mUpdateStationList.Set();
			}
		}

		private void CabineTRACKCoreService_ClientTagObsReceived(StationMaster myStnMaster, TagObservation myTagObs)
		{
			mRFIDExportDBMgr.SetNewObservationsAvailable();

			StationInfo stnInfo = LookupStationByIPAddress(myStnMaster.IPAddress);

			if (stnInfo != null)
			{
				stnInfo.LogTransaction("IN - SERVICE");
			}
			else
			{
				mUpdateStationList.Set();
			}
		}

		private void CabineTRACKCoreService_ClientConnectionChanged(StationMaster myStnMaster, bool Connected)
		{
			StationInfo stnInfo = LookupStationByIPAddress(myStnMaster.IPAddress);

			if (stnInfo != null)
			{
				if (Connected)
				{
					stnInfo.StationLoggedOn();
					stnInfo.StnStatus.IsOnLine = true;
				}
				else
				{
					stnInfo.StationLoggedOff();
					stnInfo.StnStatus.IsOnLine = false;
				}

				StationChangedDelegate myEvent = StationChangedEvent;
				if (myEvent != null)
				{
					myEvent(StationEventType.StationConnectionStatusChanged, stnInfo);
				}
			}
			else
			{
				mUpdateStationList.Set();
			}
		}

		private void mCheckForIdleStationsTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			mCheckForIdleStationsEvent.Set();
		}

		protected void SendStatusChangedEmail(StationStatusEvent StnStatusEvent)
		{
		}

	}
}
