/*
 * Holds the four-digit model number that AbstractMeter.GetMeterInfo takes from the MeterType name
 * without its "Td" prefix; it cannot change after construction.
 */
namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// 量測設備的資訊
    /// </summary>
    public class MeterInfo
    {
        private readonly string projectNo;

        public MeterInfo(string projectNo)
        {
            this.projectNo = projectNo;
        }

        /// <summary>
        /// 四位數的機型編號，例如 "4222"
        /// </summary>
        public string ProjectNo
        {
            get { return projectNo; }
        }
    }
}
