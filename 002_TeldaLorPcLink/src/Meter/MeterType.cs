namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// 量測裝置類型
    /// </summary>
    public enum MeterType
    {
        /// <summary>
        /// 未定義(表示物件還沒有任何value)
        /// </summary>
        NotDefined,

        /// <summary>
        /// 藍芽血壓計, PIC 實作
        /// </summary>
        Td1117,

        /// <summary>
        /// 藍芽耳溫型溫度計, PIC 實作
        /// </summary>
        Td1119,

        /// <summary>
        /// TD-1261, PIC 實作
        /// </summary>
        Td1261,

        /// <summary>
        /// TD-1263, PIC 實作
        /// </summary>
        Td1263,

        /// <summary>
        /// TD-2300, PIC 實作
        /// </summary>
        Td2300,

        /// <summary>
        /// 家用型血壓計, PIC 實作
        /// </summary>
        Td2501,

        /// <summary>
        /// 家用型藍芽血壓計, PIC 實作
        /// </summary>
        Td2551,

        /// <summary>
        /// TD-3018, PIC 實作
        /// </summary>
        Td3018,

        /// <summary>
        /// 藍芽溫度計，PIC 實作
        /// </summary>
        Td3132,

        /// <summary>
        /// 掌上型血壓計，PIC 實作
        /// </summary>
        Td3215,

        /// <summary>
        /// 袖珍型血壓計，PIC 實作
        /// </summary>
        Td3217,

        /// <summary>
        /// 免捲手臂式藍芽量測，PIC 實作
        /// </summary>
        Td3223,

        /// <summary>
        /// 袖珍型攜帶式，PIC 實作
        /// </summary>
        Td3224,

        /// <summary>
        /// 袖珍型USB，PIC 實作
        /// </summary>
        Td3250,

        /// <summary>
        /// 袖珍型無傳輸鍵設備，PIC 實作
        /// </summary>
        Td3252,

        /// <summary>
        /// 袖珍型 血壓計 - 藍牙版 - 紅/黑， PIC 實作
        /// </summary>
        Td3258,

        /// <summary>
        /// 袖珍型 血壓計 - 藍牙版 - 白，PIC 實作
        /// </summary>
        Td3261,

        /// <summary>
        /// 袖珍型 血壓計 - 藍牙版 - 藍，PIC 實作
        /// </summary>
        Td3263,

        /// <summary>
        /// 藍芽耳溫槍，PIC 實作
        /// </summary>
        Td4116,

        /// <summary>
        /// 藍芽血壓計，PIC 實作
        /// </summary>
        Td4207,

        /// <summary>
        /// 藍芽手圍式血壓計，nRF51822 實作
        /// </summary>
        Td4222,

        /// <summary>
        /// 藍芽手腕式血壓計，nRF51822 實作
        /// </summary>
        Td4223,

        /// <summary>
        /// 藍芽上臂式血壓計，nRF51822實作
        /// </summary>
        Td4225,

        /// <summary>
        /// 藍芽耳溫槍，nRF51822 實作
        /// </summary>
        Td4227,

        /// <summary>
        /// 藍芽溫度計，nRF51822 實作
        /// </summary>
        Td4230,

        /// <summary>
        /// 藍芽血壓計，nRF51822 實作
        /// </summary>
        Td4231,

        /// <summary>
        /// 藍芽額溫槍，nRF51822實作
        /// </summary>
        Td4232,

        /// <summary>
        /// 藍芽血氧機，nRF51822實作
        /// </summary>
        Td4234,

        /// <summary>
        /// USB體溫計，nRF51822 實作
        /// </summary>
        Td4237,

        /// <summary>
        /// 手腕式 PPG藍牙血壓機，nRF51822實作
        /// </summary>
        Td4235,

        /// <summary>
        /// 手臂式 PPG藍牙血壓機，nRF51822實作
        /// </summary>
        Td4241,

        /// <summary>
        /// USB訓練版體溫計，nRF51822實作
        /// </summary>
        Td4242,

        /// <summary>
        /// 藍芽溫度計，nRF51822實作
        /// </summary>
        Td4243,

        /// <summary>
        /// USB訓練版血氧機，nRF51822實作
        /// </summary>
        Td4244,

        /// <summary>
        /// 手臂式血壓計，nRF51822實作
        /// </summary>
        Td4245,

        /// <summary>
        /// USB訓練版血氧機，nRF51822實作
        /// </summary>
        Td4247,

        /// <summary>
        /// 串列格式USB體溫計，nRF51822實作
        /// </summary>
        Td4248,

        /// <summary>
        /// 隨身型藍芽血壓機，nRF51822實作
        /// </summary>
        Td4249,

        /// <summary>
        /// 手壓波血壓計TD-4251，nRF51822實作
        /// </summary>
        Td4251,

        /// <summary>
        /// 藍芽背景溫感器，nRF51822實作
        /// </summary>
        Td4255,

        /// <summary>
        /// 掌上型藍芽血壓計，nRF51822實作
        /// </summary>
        Td4252,

        /// <summary>
        /// 藍芽感應耳溫，nRF51822 實作
        /// </summary>
        Td4256,

        /// <summary>
        /// 手臂三組通用型血氧機，nRF51822實作
        /// </summary>
        Td4257,

        /// <summary>
        /// OTG額溫槍，nRF51822實作
        /// </summary>
        Td4265,

        /// <summary>
        /// 旋耳式藍芽耳溫槍，nRF51822實作
        /// </summary>
        Td4267,

        /// <summary>
        /// nRF51822實作
        /// </summary>
        Td4272,

        /// <summary>
        /// DNV血壓計，nRF51822實作
        /// </summary>
        Td4277,

        /// <summary>
        /// v6血壓計，nRF51822實作
        /// </summary>
        Td4278,

        /// <summary>
        /// v5血壓計，nRF51822實作
        /// </summary>
        Td4279,

        /// <summary>
        /// v7血壓計，nRF51822實作
        /// </summary>
        Td4280,

        /// <summary>
        /// VH1血壓計，nRF51822實作
        /// </summary>
        Td4281,

        /// <summary>
        /// RSE血壓計，nRF51822實作
        /// </summary>
        Td4282,

        /// <summary>
        /// V11血壓計，nRF51822實作
        /// </summary>
        Td4283,

        /// <summary>
        /// V12血壓計，nRF51822實作
        /// </summary>
        Td4286,

        /// <summary>
        /// WLD血壓計，nRF51822實作
        /// </summary>
        Td4287,

        /// <summary>
        /// 通用型量測裝置 Td-8002，nRF51822 實作
        /// </summary>
        Td8002

    }
}
