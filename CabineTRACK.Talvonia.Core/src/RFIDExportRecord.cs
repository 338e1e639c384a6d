/*
 * Holds one tag read as a flat record and writes it as one comma-separated line, taking the item
 * number from the tag when the tag exposes one.
 */
using System;

using RenleTro.CabineTRACK.CALVENEX;

using RenleTro.RFID.EPCglobal.TDS;

namespace CabineTRACK.Talvonia.Core {
    public class RFIDExportRecord {
        public string Warehouse;
        public string RunNumber;

        public string ItemNumber;
        public string TagId;

        public DateTime TimeStamp;

        public Char StatusType;
        public Char R2RSN;


        public RFIDExportRecord() { }


        public RFIDExportRecord(DateTime TimeStamp, EPCEncoding TagId)
            : this(TimeStamp, TagId, null, '\0', null) { }


        public RFIDExportRecord(DateTime TimeStamp, EPCEncoding TagId, String RunNumber, char StatusType, String Warehouse) {
            this.Warehouse = Warehouse;
            this.RunNumber = RunNumber;


            if (TagId != null) {
                // A non-null tag that is not IAWCTag leaves ItemNumber null, which ToString writes
                // as an empty field, just like the empty string used for a null tag.
                if (TagId is IAWCTag) {
                    ItemNumber = ((IAWCTag)TagId).ItemNumber;
                }

                this.TagId = TagId.GetHexStringFull();
            } else {
                ItemNumber = "";
                this.TagId = "";
            }

            this.TimeStamp = TimeStamp;
            this.StatusType = StatusType;

            return;
        }


        public override string ToString() {
            // No constructor sets R2RSN, so it prints as '\0' unless assigned. Values are not
            // quoted, and each line ends with CRLF.
            return string.Format("{0},{1},{2},{3},{4},{5},{6}\r\n", Warehouse, RunNumber, ItemNumber, TagId, TimeStamp, StatusType, R2RSN);
        }
    }
}
