namespace LoRaBackChannelHandler
{
    public class Utility
    {
    }
}
