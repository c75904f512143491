using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>TD-4222、TD-4225、TD-4207 血壓計，也能存血糖資料</para>
    /// </summary>
    public class Td4222 : AbstractMeter
    {
        public Td4222(AbstractConnection connection) : base(connection) { }

        public Td4222(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        /// <summary>
        /// A record whose byte 3 (the hour) has bit 7 set is a glucose reading, any other a blood pressure.
        /// </summary>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            byte[] record = ReadRecordBytes(recIndex, userNo);

            if ((record[3] & 0x80) != 0)
                return new Td4222BloodGlucose(record);
            return new BloodPressure(record);
        }
    }
}
