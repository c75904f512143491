/*
 * Driver for a meter that is read one 2-byte memory word at a time with command 0x22.
 * GetRecordAmount reads the record count and the newest and oldest slot indices and caches them in
 * fields. GetRecord depends on those cached values, so GetRecordAmount must run first. Records sit
 * in a ring of 351 eight-byte slots starting at 0x0400. Each record is read as four words and
 * parsed as a BloodPressure. ClearAllRecords writes the same three counters that GetRecordAmount
 * reads, and both ignore the user number.
 */
using System;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    public class Td3018_527 : AbstractMeter
    {
        #region Private Fields

        /// <summary>
        /// These fields are filled only by GetRecordAmount and stay 0 until it runs.
        /// </summary>
        int NewestIdx = 0;
        int OldestIdx = 0;
        int TotalIdx = 0;
        private const int MemoryBase = 0x0400;
        private const int MemoryOffset = 0x0008;
        /// <summary>
        /// This is the ring size used when an index wraps past slot 0.
        /// </summary>
        private const int MaxRecord = 351;

        #endregion

        public Td3018_527(Connection.AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        public override byte[] GetMemoryData(byte lowByteAddress, byte highByteAddress)
        {
            // The request carries the little-endian word address. Bytes 4 and 5 of the reply are
            // that word, low byte first.
            byte[] rxData = connection.SendAndReceiveNoChecksum(new byte[] { 0x51, 0x22, lowByteAddress, highByteAddress, 0x00, 0x00, 0xa3 }, 7, 2);

            byte[] dataSection = new byte[2];
            dataSection[0] = rxData[4];
            dataSection[1] = rxData[5];

            return dataSection;
        }

        public override MeterType GetMeterType()
        {
            byte[] modelSection = GetMemoryData(0x02, 0x00);

            // The model number is stored little-endian at address 0x0002. For example, bytes 0xCA,
            // 0x0B give 3018, which becomes "Td3018" and then MeterType.Td3018. Enum.Parse throws
            // ArgumentException if no member has that name.
            string modelNo = string.Format("{0:d4}", modelSection[1] * 256 + modelSection[0]);

            return (MeterType)Enum.Parse(typeof(MeterType), "Td" + modelNo);
        }

        public override int GetRecordAmount(MeterUserNo userNo)
        {
            return GetRecordAmount();
        }
        public int GetRecordAmount()
        {
            byte[] nSectionData = GetMemoryData(0x3a, 0x00); //總資料筆數
            int numberOfRecord = (nSectionData[1] << 8) + nSectionData[0];

            nSectionData = GetMemoryData(0x3c, 0x00); //最新一筆
            NewestIdx = (nSectionData[1] << 8) + nSectionData[0];
            // 0xFFFF is the value ClearAllRecords writes, so it is read as slot 0.
            if (NewestIdx == 65535) NewestIdx = 0;

            nSectionData = GetMemoryData(0x3e, 0x00); //最舊一筆
            OldestIdx = (nSectionData[1] << 8) + nSectionData[0];
            if (OldestIdx == 65535) OldestIdx = 0;

            TotalIdx = numberOfRecord;

            return numberOfRecord;
        }

        /// <summary>
        /// 取得量測資料
        /// TD-3218 裏面的索引是 0 開始
        /// </summary>
        /// <param name="recIndex">量測資料索引值，由 TxCmd.GetRecordAmount取得要取幾筆</param>
        /// <param name="userNo">哪個使用者的資料(3018才需要)</param>
        /// <returns></returns>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            return GetRecord(recIndex);
        }

        /// <summary>
        /// The index counts back from the newest record. With OldestIdx 0, NewestIdx 5 and recIndex
        /// 2, the address is 0x0400 + 3*8 = 0x0418. Once the ring has wrapped and recIndex is past
        /// NewestIdx, it continues from the top slot: NewestIdx 3 and recIndex 5 give slot 349,
        /// which is address 0x0EE8.
        /// </summary>
        public AbstractRecord GetRecord(int recIndex)
        {
            byte lowByteAddress = 0;
            byte highByteAddress = 0;
            int recordAddress = 0;
            byte[] recordBytes = new byte[8];

            if (OldestIdx == 0)
                recordAddress = MemoryBase + ((NewestIdx - recIndex) * MemoryOffset);
            else if (OldestIdx > 0)
            {
                if (recIndex <= NewestIdx)
                    recordAddress = MemoryBase + ((NewestIdx - recIndex) * MemoryOffset);
                else
                    recordAddress = MemoryBase + (((MaxRecord + NewestIdx) - recIndex) * MemoryOffset);
            }

            // The 8-byte record is fetched as four consecutive words at the address plus 0, 2, 4
            // and 6. Each word's low byte comes first.
            for (int word = 0; word < 4; word++)
            {
                lowByteAddress = Convert.ToByte((recordAddress + (2 * word)) & 0xFF);
                highByteAddress = Convert.ToByte((recordAddress + (2 * word)) >> 8);
                
                byte[] bytes = GetMemoryData(lowByteAddress, highByteAddress);
                recordBytes[(2 * word)] = bytes[0];
                recordBytes[(2 * word + 1)] = bytes[1];
            }
            
            return new BloodPressure(recordBytes);
        }

        public void ClearAllRecords()
        {
            ClearAllRecords(MeterUserNo.CurrentUser);
        }
        /// <summary>
        /// This resets the oldest and newest indices to 0xFFFF and the count to 0 at the same
        /// addresses GetRecordAmount reads. The fields cached in this object are not updated until
        /// GetRecordAmount runs again.
        /// </summary>
        public override void ClearAllRecords(MeterUserNo userNo)
        {           
            connection.SendAndReceiveNoChecksum(new byte[] { 0x51, 0x32, 0x3E, 0x00, 0xFF, 0xFF, 0xA3 }, 7, 1); //清除 OldestIdx 最舊一筆
            connection.SendAndReceiveNoChecksum(new byte[] { 0x51, 0x32, 0x3c, 0x00, 0xFF, 0xFF, 0xA3 }, 7, 1); //清除 NewestIdx 最新一筆
            connection.SendAndReceiveNoChecksum(new byte[] { 0x51, 0x32, 0x3A, 0x00, 0x00, 0x00, 0xA3 }, 7, 1); //清除總資料筆數
        }

        /// <summary>
        /// With error set to true, a call through the Td3018_527 type fails to compile, while a
        /// call through AbstractMeter reaches the throw.
        /// </summary>
        [Obsolete("not support this method", true)]
        public override DateTime GetDateTime()
        {
            throw new NotSupportedException();
        }

        [Obsolete("not support this method", true)]
        public override void SetDateTime(DateTime dateTime)
        {
            throw new NotSupportedException();
        }
    }
}
