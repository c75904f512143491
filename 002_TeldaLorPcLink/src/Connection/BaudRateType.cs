/*
 * Baud rates tried during detection; NotDefined (0) means no rate was found.
 */
namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// 鮑率的列舉型態
    /// </summary>
    public enum BaudRateType
    {
        NotDefined = 0,
        BR9600 = 9600,
        BR19200 = 19200
    }
}
