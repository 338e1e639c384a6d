/*
 * Holds one tagged item placed on a pallet, with its station, user, skid, order and ship-to data,
 * and writes it as one comma-separated line. Every constructor value goes through the public
 * properties, which only read and write the backing fields. Tag data is reduced to its full hex
 * string and, when the tag exposes one, its item number.
 */
using System;

using RenleTro.CabineTRACK.CALVENEX;

using RenleTro.RFID.EPCglobal.TDS;

namespace CabineTRACK.Talvonia.Core {
    public class RFIDPalletItemRecord {
        private String mWarehouse;
        private String mStationNumber;
        private String mItemNumber;
        private String mTagId;
        private String mUserId;
        private DateTime mCreateTime;
        private double mSkidNumber;
        private double mOrderNumber;
        private String mShipTo;


        public RFIDPalletItemRecord() { }


        /// <summary>
        /// In this short form, station, warehouse and user stay null, the skid and order numbers
        /// are 0, and ship-to is an empty string.
        /// </summary>
        public RFIDPalletItemRecord(DateTime CreateTime, EPCEncoding TagId)
            : this(CreateTime, TagId, null, null, null, 0, 0, "") { }


        public RFIDPalletItemRecord(DateTime CreateTime, EPCEncoding TagId, String StationNumber, String Warehouse, String UserId, double SkidNumber, double OrderNumber, String ShipTo) {
            this.Warehouse = Warehouse;
            this.StationNumber = StationNumber;
            this.UserId = UserId;


            if (TagId != null) {
                // A non-null tag that is not IAWCTag leaves ItemNumber null rather than empty.
                if (TagId is IAWCTag) {
                    ItemNumber = ((IAWCTag)TagId).ItemNumber;
                }

                this.TagId = TagId.GetHexStringFull();
            } else {
                ItemNumber = "";
                this.TagId = "";
            }

            this.CreateTime = CreateTime;
            this.SkidNumber = SkidNumber;
            this.OrderNumber = OrderNumber;
            this.ShipTo = ShipTo;
            return;
        }


        public String Warehouse { get { return mWarehouse; } set { mWarehouse = value; } }
        public String StationNumber { get { return mStationNumber; } set { mStationNumber = value; } }
        public String ItemNumber { get { return mItemNumber; } set { mItemNumber = value; } }
        public String TagId { get { return mTagId; } set { mTagId = value; } }
        public String UserId { get { return mUserId; } set { mUserId = value; } }
        public DateTime CreateTime { get { return mCreateTime; } set { mCreateTime = value; } }
        public double SkidNumber { get { return mSkidNumber; } set { mSkidNumber = value; } }
        public double OrderNumber { get { return mOrderNumber; } set { mOrderNumber = value; } }
        public String ShipTo { get { return mShipTo; } set { mShipTo = value; } }


        public override string ToString() {
            // Writes nine fields in property order and ends the line with CRLF. Null strings print
            // as empty fields. CreateTime and the two double fields use default current-culture
            // formatting, so a SkidNumber of 12 prints as 12.
            return string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}\r\n", Warehouse, StationNumber, ItemNumber, TagId, UserId, CreateTime, SkidNumber, OrderNumber, ShipTo);
        }
    }
}
