/*
 * Severity levels for Log.Write, where Unknown makes it throw.
 */
namespace LoRaBackChannelHandler
{
    public enum LogLevel
    {
        Unknown = 0,
        Debug   = 1,
        Info    = 2,
        Warn    = 3,
        Error   = 4,
        Fatal   = 5
    }
}
