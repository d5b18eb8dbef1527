namespace LoRa_IND_DeviceImporter
{
    // Base type of a 900 MHz LoRa device, the last column of an import line; CSVDeviceConfig.ExtraInfo names it.
    public enum DEVICE_BASE_TYPE_900
    {
        STANDALONE,
        MODBUS,
        HUMIDITY
    }
}
