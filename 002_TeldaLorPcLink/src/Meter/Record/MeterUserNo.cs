namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// <para>單槍匹馬型的血壓計，其值為 0 (CurrentUser)，例如 TD-3215</para>
    /// <para>User1、User2、User3 提供給具有多組使用者(3018 系列)的血壓計使用</para>
    /// <para>User1表示血壓計內儲存第一組使用者的資料</para>
    /// </summary>
    public enum MeterUserNo
    {
        /// <summary>
        /// 單使用者的血壓計，其值為 0 (CurrentUser, 例如 TD-3215)
        /// </summary>
        CurrentUser = 0,
        
        /// <summary>
        /// 多使用者內儲存的第一組使用者資料
        /// </summary>
        User1 = 1,

        /// <summary>
        /// 多使用者內儲存的第二組使用者資料
        /// </summary>
        User2 = 2,

        /// <summary>
        /// 多使用者內儲存的第三組使用者資料
        /// </summary>
        User3 = 3,

        /// <summary>
        /// 多使用者內儲存的第四組使用者資料
        /// </summary>
        User4 = 4
    }
}
