/*
 * Reads blood glucose meters over the base class's command protocol. It keeps every inherited
 * command and only decodes each record's eight bytes, from the date-time and value replies, as a
 * BloodGlucose.
 */
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>通用型血糖機物件 (TD-4255)</para>
    /// </summary>
    public class GenBgmMeter : AbstractMeter
    {
        public GenBgmMeter(AbstractConnection connection) : base(connection) { }

        public GenBgmMeter(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            // Index 0 is the newest record; the user number is replaced by the current user when
            // IsSingleUserMeter is true.
            return new BloodGlucose(ReadRecordBytes(recIndex, userNo));
        }
    }
}
