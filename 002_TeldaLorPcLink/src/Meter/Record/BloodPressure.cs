/*
 * Blood pressure record, built from decoded values or from the eight record bytes. The byte
 * constructor fills only the time, systolic, diastolic and pulse, so the mean arterial pressure
 * stays 0 and the four flags stay false. Byte 7 is not read.
 */
using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// 血壓量測資料
    /// </summary>
    public class BloodPressure : AbstractRecord
    {
        private int systolic;
        private int diastolic;
        private int pulse;
        private int meanArterialPressure;
        private bool bodyMovement;
        private bool cuffLoose;
        private bool irregularPulse;
        private bool improperPosition;

        /// <summary>
        /// The only way to set the mean arterial pressure and the four measurement flags.
        /// </summary>
        public BloodPressure(DateTime measureDateTime, int systolic, int diastolic, int pulse, int meanArterialPressure,
                             bool bodyMovement, bool cuffLoose, bool irregularPulse, bool improperPosition)
        {
            this.measureDateTime = measureDateTime;
            this.systolic = systolic;
            this.diastolic = diastolic;
            this.pulse = pulse;
            this.meanArterialPressure = meanArterialPressure;
            this.bodyMovement = bodyMovement;
            this.cuffLoose = cuffLoose;
            this.irregularPulse = irregularPulse;
            this.improperPosition = improperPosition;
        }

        /// <summary>
        /// 從 RX25 與 RX26 讀到的 8 個 bytes：0-3 是量測時間 (同 Temperature)，4 收縮壓，5 舒張壓，6 脈搏
        /// </summary>
        public BloodPressure(byte[] rx25Andrx26DataBytes)
        {
            // Kept for ToString's RawData; the array is stored as given, not copied.
            this.recordRawBytes = rx25Andrx26DataBytes;
            this.measureDateTime = MeterCmdUtil.ToDateTime(rx25Andrx26DataBytes, 0);
            // Each value is one unsigned byte, so it ranges from 0 to 255. For the bytes A5 18 07
            // 09 78 00 50 48, systolic is 0x78 = 120, diastolic 0 and pulse 0x50 = 80.
            this.systolic = rx25Andrx26DataBytes[4];
            this.diastolic = rx25Andrx26DataBytes[5];
            this.pulse = rx25Andrx26DataBytes[6];
        }

        public int Systolic { get { return this.systolic; } }
        public int Diastolic { get { return this.diastolic; } }
        public int Pulse { get { return this.pulse; } }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",Systolic:" + Systolic + ",Diastolic:" + Diastolic + ",Pulse:" + Pulse
                    + ",MeanArterialPressure:" + meanArterialPressure + ",BodyMovement:" + bodyMovement + ",CuffLoose:" + cuffLoose
                    + ",IrregularPulse:" + irregularPulse + ",ImproperPosition:" + improperPosition
                    + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
