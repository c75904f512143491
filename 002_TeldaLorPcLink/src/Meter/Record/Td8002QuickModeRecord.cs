/*
 * Parses one TD-8002 quick-mode reply into a typed reading. Bytes 4 to 8 give minute, hour, day,
 * month and years past 2000, and byte 2 selects which measurement starts at byte 10. At most one
 * of the four typed records is built, and the rest stay null. ToString reports whichever ones are
 * non-null plus the raw frame in hex.
 */
using System;
using System.Text;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// Td8002 快速模式回覆資料
    /// </summary>
    public class Td8002QuickModeRecord : AbstractRecord
    {
        /// <summary>
        /// The raw class byte is kept even when it matches none of the four cases. In that case all
        /// four typed records stay null.
        /// </summary>
        private byte quickModeDataClass; //QuickMode Device(0:BPM, 1:SPo2, 2:BGM, 3:IRT)
        private BloodGlucose bloodGlucose;
        private BloodPressure bloodPressure;
        private Temperature temperature;
        private Spo2 spo2;

        public Td8002QuickModeRecord(byte[] rx25Cmd)
        {
            byte dataType = rx25Cmd[2];
            int measureMinute = rx25Cmd[4];
            int measureHour = rx25Cmd[5];
            int measureDay = rx25Cmd[6];
            int measureMonth = rx25Cmd[7];
            // The seconds are always 0. DateTime throws ArgumentOutOfRangeException if any field
            // is out of range, for example a month byte of 0.
            int measureYear = 2000 + rx25Cmd[8];
            DateTime measureDateTime = new DateTime(measureYear, measureMonth, measureDay, measureHour, measureMinute, 0);



            // These locals are shared across the switch cases, so their names describe more than
            // one use. Only the values for the chosen case are filled.
            int systolicFirstValueAndglucoseValue = 0;
            int diastolicAndspO2FirstValue = 0;
            int pulseFirstValueAndspO2SecondValue=0;
            int meanArterialPressure = 0;
            decimal temperatureValue = 0;
            BloodPressure bloodPressure = null;
            Spo2 spO2 = null;
            BloodGlucose bloodGlucose = null;
            Temperature temperature = null;
            switch (dataType) {
                case 0:
                    // Each value is 16-bit little-endian with the low byte first; for example,
                    // bytes 10–11 of 0x78, 0x00 give 120.
                    systolicFirstValueAndglucoseValue = (rx25Cmd[10 + 1] << 8) + rx25Cmd[10];
                    diastolicAndspO2FirstValue = (rx25Cmd[12 + 1] << 8) + rx25Cmd[12];
                    pulseFirstValueAndspO2SecondValue = (rx25Cmd[14 + 1] << 8) + rx25Cmd[14];
                    meanArterialPressure = (rx25Cmd[16 + 1] << 8) + rx25Cmd[16];

                    // The four trailing flags are passed as false because the frame carries no
                    // bits for them.
                    bloodPressure = new BloodPressure(measureDateTime, systolicFirstValueAndglucoseValue, diastolicAndspO2FirstValue, pulseFirstValueAndspO2SecondValue, meanArterialPressure, false, false, false, false);
                    break;

                case 1:
                    pulseFirstValueAndspO2SecondValue = (rx25Cmd[10 + 1] << 8) + rx25Cmd[10];
                    meanArterialPressure = (rx25Cmd[12 + 1] << 8) + rx25Cmd[12];
                    // The values from bytes 10–11 and 12–13 go to the Spo2 constructor
                    // positionally, in that order.
                    spO2 = new Spo2(measureDateTime, pulseFirstValueAndspO2SecondValue, meanArterialPressure);
                    break;

                case 2:
                    systolicFirstValueAndglucoseValue = (rx25Cmd[10 + 1] << 8) + rx25Cmd[10];
                    // Only the glucose value comes from the frame. The remaining arguments are
                    // fixed at 0 and BloodGlucoseType.Gen.
                    bloodGlucose = new BloodGlucose(measureDateTime, systolicFirstValueAndglucoseValue, 0, BloodGlucoseType.Gen, 0);
                    break;

                case 3:
                    // The reading is in tenths of a degree: bytes 0x6F, 0x01 give 367, which
                    // becomes 36.7. The type is always Ear, and the ambient temperature is 0.
                    temperatureValue = ((rx25Cmd[10 + 1] << 8) + rx25Cmd[10]) * 0.1m;
                    temperature = new Temperature(measureDateTime, temperatureValue, 0.0m, TemperatureType.Ear);
                    break;

            }
            // The caller's array is stored by reference, so later changes to it show up in the
            // RawData that ToString prints.
            this.recordRawBytes = rx25Cmd;
            this.measureDateTime = measureDateTime;
            this.quickModeDataClass = dataType;
            this.bloodGlucose = bloodGlucose;
            this.bloodPressure = bloodPressure;
            this.temperature = temperature;
            this.spo2 = spO2;
        }

        /// <summary>
        /// Quick Mode Device(0:BPM, 1:SPo2, 2:BGM, 3:IRT)
        /// </summary>
        public byte QuickModeDataClass { get { return this.quickModeDataClass; } }

        public BloodGlucose BloodGlucose { get { return this.bloodGlucose; } }
        public BloodPressure BloodPressure { get { return this.bloodPressure; } }
        public Temperature Temperature { get { return this.temperature; } }
        public Spo2 Spo2 { get { return this.spo2; } }

        /// <summary>
        /// Each non-null typed record is appended with a trailing comma, and RawData is always
        /// last.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("MeasureTime:" + this.MeasureDateTime + ",");
            sb.Append("QuickModeDataClass(0:BPM,1:SPO2,2:BGM,3IRT):" + this.QuickModeDataClass + ",");

            if (this.BloodGlucose != null)
            {
                sb.Append(this.BloodGlucose.ToString() + ",");
            }

            if (this.BloodPressure != null)
            {
                sb.Append(this.BloodPressure.ToString() + ",");
            }

            if (this.Temperature != null)
            {
                sb.Append(this.Temperature.ToString() + ",");
            }

            if (this.Spo2 != null)
            {
                sb.Append(this.Spo2.ToString() + ",");
            }

            sb.Append("RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes));

            return sb.ToString();
        }
    }
}
