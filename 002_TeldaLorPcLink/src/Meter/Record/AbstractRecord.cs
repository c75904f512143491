/*
 * Base of the record classes: subclasses fill the measurement time and, when built from meter
 * bytes, keep those raw bytes for ToString.
 */
using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// 量測資料的基底類別
    /// </summary>
    public abstract class AbstractRecord
    {
        protected DateTime measureDateTime;
        protected byte[] recordRawBytes;

        /// <summary>
        /// 量測時間
        /// </summary>
        public DateTime MeasureDateTime
        {
            get { return this.measureDateTime; }
        }
    }
}
