/*
 * Pulse oximetry record built only from given values. It keeps no raw bytes, so its ToString
 * prints just the time, saturation and pulse.
 */
using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// 血氧量測資料
    /// </summary>
    public class Spo2 : AbstractRecord
    {
        private int oxygenSaturation;
        private int pulse;

        public Spo2(DateTime measureDateTime, int oxygenSaturation, int pulse)
        {
            this.measureDateTime = measureDateTime;
            this.oxygenSaturation = oxygenSaturation;
            this.pulse = pulse;
        }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",SpO2:" + oxygenSaturation + ",Pulse:" + pulse;
        }
    }
}
