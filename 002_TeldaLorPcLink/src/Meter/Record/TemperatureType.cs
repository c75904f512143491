namespace TeldaLor.PcLink.Meter.Record
{
    public enum TemperatureType
    {
        //With TD-1119
        Ear = 0,

        //With TD-1117
        Forehead = 1,

        /// <summary>
        /// These are the raw values 2 and 3 of the 2-bit type field in Temperature records.
        /// </summary>
        Undefine1 = 2,
        Undefine2 = 3,

        //不明
        Body = 4,
    }
}
