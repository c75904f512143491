namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// 量體重(WS)裝置的資料庫的量測者性別
    /// </summary>
    public enum WeightScaleGenderType
    {
        /// <summary>
        /// 女性
        /// </summary>
        Female,

        /// <summary>
        /// 男性
        /// </summary>
        Male,

        /// <summary>
        /// 未定義
        /// </summary>
        NotDefined
    }
}
