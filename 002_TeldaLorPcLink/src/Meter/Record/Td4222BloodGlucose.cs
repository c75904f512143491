namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// TD-4222 存的血糖資料，與 BloodGlucose 同樣的 8 個 bytes
    /// </summary>
    public class Td4222BloodGlucose : BloodGlucose
    {
        public Td4222BloodGlucose(byte[] rx25Andrx26DataBytes) : base(rx25Andrx26DataBytes) { }
    }
}
