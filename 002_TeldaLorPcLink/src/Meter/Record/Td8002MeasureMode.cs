namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// Td-8002 的量測模式
    /// </summary>
    public enum Td8002MeasureMode
    {
        /// <summary>
        /// 快速量測模式
        /// </summary>
        QuickMode = 1,

        /// <summary>
        /// 護理
        /// </summary>
        NursingMode = 2
    }
}
