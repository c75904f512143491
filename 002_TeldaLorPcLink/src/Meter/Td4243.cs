using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>TD-4243 藍芽溫度計與 TD-4223 藍芽手腕式血壓計</para>
    /// </summary>
    public class Td4243 : AbstractMeter
    {
        private MeterType meterType = MeterType.NotDefined;

        public Td4243(AbstractConnection connection) : base(connection) { }

        public Td4243(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        /// <summary>
        /// A TD-4223 keeps blood pressure records, a TD-4243 temperatures; the model is asked once.
        /// </summary>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            if (meterType == MeterType.NotDefined)
                meterType = GetMeterType();

            byte[] record = ReadRecordBytes(recIndex, userNo);
            if (meterType == MeterType.Td4223)
                return new BloodPressure(record);
            return new Temperature(record);
        }
    }
}
