namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// <para>血糖機的型態</para>
    /// </summary>
    public enum BloodGlucoseType
    {
        /// <summary>
        /// 沒有區分，只有一筆資料
        /// </summary>
        Gen = 0,

        /// <summary>
        /// 飯前(AntePrandial)
        /// </summary>
        AC = 1,

        /// <summary>
        /// 飯後(PostPrandial)
        /// </summary>
        PC = 2,

        /// <summary>
        /// 睡前(QuaqueCubital)
        /// </summary>
        QC = 3
    }
}
