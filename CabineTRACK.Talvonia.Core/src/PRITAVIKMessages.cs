using System;
using System.Diagnostics;

using RenleTro.RFID.EPCglobal.TDS;
using RenleTro.CabineTRACK.CALVENEX;
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using System.Threading;

namespace CabineTRACK.Talvonia.Core
{
    #region Generic Station Comm classes
    /// <summary>
    /// General class to handle Timer objects with the advantage of being able to stop and disposed timers.
    /// </summary>
    public class StartStopTimer : IDisposable {
        protected TimerCallback mCallback;
        protected TimeSpan mPeriod;
        protected Timer mTimer;

        public StartStopTimer(TimerCallback Callback, TimeSpan Period) {
            mCallback = Callback;
            mPeriod = Period;
        }

        /// <summary>
        /// Stops the timer and restarts it again
        /// </summary>
        public void Reset() {
            Stop();
            Start();
        }

        /// <summary>
        /// End and dispose the timer if it is running
        /// </summary>
        public void Stop() {
            if (mTimer != null) {
                mTimer.Dispose();
                mTimer = null;
            }
        }

        /// <summary>
        /// Start the timer if it is not running
        /// </summary>
        public void Start() {
            if (mTimer == null)
                mTimer = new Timer(mCallback, null, checked((int)Math.Round(mPeriod.TotalMilliseconds)), Timeout.Infinite);
        }

        public void Dispose() {
            if (mTimer != null)
                mTimer.Dispose();
        }
    }
    #endregion


    #region NAAP Station Comm class
    /// <summary>
    /// StationCommNAAPv2 uses RenleTro.NAAP to handle station communications
    /// </summary>
    public class StationCommNAAPv2 : StationComm {
        protected RenleTro.NAAP.Session mSession;
        protected RenleTro.NAAP.Channel mChannel;


        public StationCommNAAPv2(RenleTro.NAAP.Session Session) {
            if(Session == null)
                throw new ArgumentNullException("Session");

            mSession = Session;
            mSession.Closed += new RenleTro.NAAP.Session.ClosedDelegate(mSession_Closed);
            mSession.ChannelStarted += new RenleTro.NAAP.Session.ChannelStartedDelegate(mSession_ChannelStarted);
            mSession.ChannelClosed += new RenleTro.NAAP.Session.ChannelClosedDelegate(mSession_ChannelClosed);
        }


        /// <summary>
        /// Is the socket still connected?
        /// </summary>
        public override bool IsConnected { get { return mSession != null && mSession.IsConnected; } }


        /// <summary>
        /// Gets the remote end of the client established the connection with.
        /// </summary>
        public override System.Net.IPEndPoint RemoteEndPoint { get { return mSession == null ? null : mSession.RemoteEndPoint; } }


        /// <summary>
        /// Start the comm object
        /// </summary>
        public override void Start() {
            if (mSession == null)
                throw new ArgumentNullException("Session");

            mSession.Start();
        }


        /// <summary>
        /// Shut the comm object down (i.e: close the comm port, terminate communications with the client)
        /// </summary>
        public override void Shutdown() {
            if (mSession != null) {
                mSession.Close();
                mSession = null;
            }

            if (mChannel != null)
                mChannel = null;
        }


        /// <summary>
        /// Sends data to the remote client to see if there is a response
        /// </summary>
        /// <returns>true - Client responded</returns>
        public override bool StatusPing() {

            if (!IsConnected)
                return false;

            string RPYPayload = null;
            return SendMSG("<ping/>", out RPYPayload);

        }



        #region NAAP callbacks
        protected void mSession_Closed(RenleTro.NAAP.Session Session) {
        }

        protected void mSession_ChannelStarted(RenleTro.NAAP.Channel Channel) {
            if (Channel.Number == 1) {
                mChannel = Channel;
                Channel.MSGReceived += new RenleTro.NAAP.Channel.MSGReceivedDelegate(mChannel_MSGReceived);
            }
        }

        protected void mSession_ChannelClosed(RenleTro.NAAP.Channel Channel) {
            if (Channel.Number == 1) {
                OnConnectionClosed();
                mChannel.MSGReceived -= new RenleTro.NAAP.Channel.MSGReceivedDelegate(mChannel_MSGReceived);
                mChannel = null;
            }
        }

        protected void mChannel_MSGReceived(RenleTro.NAAP.Channel Channel, RenleTro.NAAP.Message Msg) {
            SendRPY(Msg, "<dt>" + Microsoft.VisualBasic.DateAndTime.Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") + "</dt>");
            OnDataReceived(Msg.Payload);
        }


        #endregion
        #region SendMSG/SendRPY
        protected bool SendMSG(string MSGPayload, out string RPYPayload) {

            if (mChannel == null || mSession == null) {
                RPYPayload = null;
                return false;
            }

            RPYPayload = null;
            RenleTro.NAAP.Reply Reply = new RenleTro.NAAP.Reply();

            if (mChannel.SendMSG(MSGPayload, Reply)) {
                if (Reply.WaitForReply(30000, false)) {
                    RPYPayload = Reply.Payload;
                    if (RPYPayload == null)
                        RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "Waiting for reply - Timeout");
                }
                else {
                    RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "SendMSG failed - Timeout waiting for reply");
                    return false;
                }
            }
            else
                return false;

            return true;
        }

        protected void SendRPY(RenleTro.NAAP.Message Msg, string RPYPayload) {
            Msg.SendRPY(RPYPayload);
        }
        #endregion
    }
    #endregion


    #region Legacy XML (in order to be backward compatible) Station Comm class
    /// <summary>
    /// StationCommXml uses an XmlConnection object to handle station communications
    /// </summary>
    public class StationCommXml : StationComm {
        protected XmlConnection mXmlComm;
        protected System.Net.IPAddress mRemoteIPAddress;


        public StationCommXml(System.Net.Sockets.Socket Socket) {
            mXmlComm = new XmlConnection(Socket);
            mXmlComm.SocketClosed += new XmlConnection.SocketClosedEventHandler(mXmlComm_SocketClosed);
            mXmlComm.DataReceived += new XmlConnection.DataReceivedEventHandler(mXmlComm_DataReceived);
        }


        /// <summary>
        /// Is the socket still connected?
        /// </summary>
        public override bool IsConnected { get { return mXmlComm != null && mXmlComm.IsConnected; } }


        /// <summary>
        /// Gets the remote end of the client established the connection with.
        /// </summary>
        public override System.Net.IPEndPoint RemoteEndPoint { get { return mXmlComm == null ? null : mXmlComm.RemoteEndPoint; } }


        /// <summary>
        /// Start the comm object
        /// </summary>
        public override void Start() {
            if (mXmlComm == null)
                throw new ArgumentNullException("SerialPort");

            mXmlComm.Start();
        }


        /// <summary>
        /// Shut the comm object down (i.e: close the comm port, terminate communications with the client)
        /// </summary>
        public override void Shutdown() {
            if (mXmlComm == null)
                throw new ArgumentNullException("SerialPort");

            mXmlComm.Shutdown();
        }


        #region XmlComm callbacks
        protected void mXmlComm_SocketClosed(XmlConnection XmlConn) {
            OnConnectionClosed();
        }


        protected void mXmlComm_DataReceived(XmlConnection XmlConn, XmlConnection.RxPacket RxPkt) {
            SendAck(RxPkt.SeqNum);

            if (RxPkt.Type == "MSG")
                OnDataReceived(RxPkt.Payload);
        }
        #endregion


        protected void SendAck(int SeqNum) {
            mXmlComm.SendAck(SeqNum);
        }
    }
    #endregion

}
