/*
 * Blood glucose record, built either from decoded values or from the eight record bytes. For the
 * bytes A5 18 47 89 78 00 00 00, the time is 2012-05-05 09:07, the glucose is 0x00 * 256 + 0x78 =
 * 120, and the type is 0x47 >> 6 = 1. Bits 6-7 of byte 2 carry the type and bits 0-5 the minute,
 * so ToDateTime's 0x3f mask keeps the two apart.
 */
using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// 血糖量測資料
    /// </summary>
    public class BloodGlucose : AbstractRecord
    {
        private int glucose;
        private int ambientTemperature;
        private BloodGlucoseType bgTypeData;
        private int codeNo;

        /// <summary>
        /// This constructor leaves recordRawBytes null, and ToString then prints an empty RawData
        /// because ConvertToHexString maps null to "".
        /// </summary>
        public BloodGlucose(DateTime measureDateTime, int glucose, int ambientTemperature, BloodGlucoseType bgTypeData, int codeNo)
        {
            this.measureDateTime = measureDateTime;
            this.glucose = glucose;
            this.ambientTemperature = ambientTemperature;
            this.bgTypeData = bgTypeData;
            this.codeNo = codeNo;
        }

        /// <summary>
        /// 從 RX25 與 RX26 讀到的 8 個 bytes：0-3 是量測時間 (同 Temperature)，byte 2 的最高兩個 bit 是
        /// BloodGlucoseType；4-5 是血糖值 (little-endian)，6 環境溫度，7 code no
        /// </summary>
        public BloodGlucose(byte[] rx25Andrx26DataBytes)
            : this(MeterCmdUtil.ToDateTime(rx25Andrx26DataBytes, 0), rx25Andrx26DataBytes[5] * 256 + rx25Andrx26DataBytes[4],
                   rx25Andrx26DataBytes[6], (BloodGlucoseType)(rx25Andrx26DataBytes[2] >> 6), rx25Andrx26DataBytes[7])
        {
            // Assigned after the chained constructor has decoded the fields; it is used only by
            // ToString.
            this.recordRawBytes = rx25Andrx26DataBytes;
        }

        public int Glucose { get { return this.glucose; } }
        public BloodGlucoseType BGTypeData { get { return this.bgTypeData; } }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",Glucose:" + Glucose + ",BGType:" + BGTypeData + ",AmbientTemperature:" + ambientTemperature
                    + ",CodeNo:" + codeNo + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
