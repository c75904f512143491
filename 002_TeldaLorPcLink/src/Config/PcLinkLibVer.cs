namespace TeldaLor.PcLink.Config
{
    /// <summary>
    /// <para>啟用</para>
    /// </summary>
    internal enum PcLinkLibVer
    {
        /// <summary>
        /// 使用者等級
        /// </summary>
        EndUser = 0,

        /// <summary>
        /// 工程師等級
        /// </summary>
        Engineer = 1
    }
}
