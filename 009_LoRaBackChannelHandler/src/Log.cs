/*
 * Wraps a single log4net logger named "LoRaDataCollector" for the whole program. Every Debug,
 * Info, Warn, Error and Fatal overload, plain or format-string, puts the GetPrefix timestamp in
 * front and forwards to the matching ILog method. Write chooses the level method at run time from
 * a LogLevel value. The prefix is built on every call, before log4net checks whether the level is
 * enabled, so even disabled levels pay for the time-zone conversion.
 */
using System;
using log4net;

namespace LoRaBackChannelHandler
{
    public static class Log
    {
        /// <summary>
        /// Each defined level maps to its own method, while Unknown, or any integer cast outside
        /// Debug to Fatal, throws a bare Exception with no message.
        /// </summary>
        public static void Write(string message, LogLevel logLevel)
        {
            switch (logLevel)
            {
                case LogLevel.Debug:
                    Log.Debug(message);
                    break;
                case LogLevel.Info:
                    Log.Info(message);
                    break;
                case LogLevel.Warn:
                    Log.Warn(message);
                    break;
                case LogLevel.Error:
                    Log.Error(message);
                    break;
                case LogLevel.Fatal:
                    Log.Fatal(message);
                    break;
                default:
                    throw new Exception();
            }
        }

        /// <summary>
        /// The logger name is fixed, so log4net configuration must name "LoRaDataCollector" to
        /// route or filter this output.
        /// </summary>
        private static readonly ILog _log =
            LogManager.GetLogger("LoRaDataCollector");

        #region Debug

        /// <summary>
        /// Joining the message to the prefix turns it into text with ToString, so log4net receives
        /// a string rather than the original object, and a null message logs only the prefix.
        /// </summary>
        public static void Debug(object message)
        {
            _log.Debug(Log.GetPrefix() + message);
        }

        /// <summary>
        /// The exception is passed to log4net separately instead of being folded into the message
        /// text, so the layout decides how to render it.
        /// </summary>
        public static void Debug(object message, Exception exception)
        {
            _log.Debug(Log.GetPrefix() + message, exception);
        }

        /// <summary>
        /// The prefix becomes part of the format string itself, and the arguments still fill its
        /// placeholders.
        /// </summary>
        public static void DebugFormat(string format, object arg0)
        {
            _log.DebugFormat(Log.GetPrefix() + format, arg0);
        }

        public static void DebugFormat(string format, params object[] args)
        {
            _log.DebugFormat(Log.GetPrefix() + format, args);
        }

        /// <summary>
        /// provider formats only the arguments, because the prefix was already formatted with the
        /// current culture.
        /// </summary>
        public static void DebugFormat(IFormatProvider provider, string format,
            params object[] args)
        {
            _log.DebugFormat(provider, Log.GetPrefix() + format, args);
        }

        public static void DebugFormat(string format, object arg0, object arg1)
        {
            _log.DebugFormat(Log.GetPrefix() + format, arg0, arg1);
        }

        public static void DebugFormat(string format, object arg0, object arg1, object arg2)
        {
            _log.DebugFormat(Log.GetPrefix() + format, arg0, arg1, arg2);
        }

        #endregion

        #region Info

        public static void Info(object message)
        {
            _log.Info(Log.GetPrefix() + message);
        }

        public static void Info(object message, Exception exception)
        {
            _log.Info(Log.GetPrefix() + message, exception);
        }

        public static void InfoFormat(string format, object arg0)
        {
            _log.InfoFormat(Log.GetPrefix() + format, arg0);
        }

        public static void InfoFormat(string format, params object[] args)
        {
            _log.InfoFormat(Log.GetPrefix() + format, args);
        }

        public static void InfoFormat(IFormatProvider provider, string format,
            params object[] args)
        {
            _log.InfoFormat(provider, Log.GetPrefix() + format, args);
        }

        public static void InfoFormat(string format, object arg0, object arg1)
        {
            _log.InfoFormat(Log.GetPrefix() + format, arg0, arg1);
        }

        public static void InfoFormat(string format, object arg0, object arg1, object arg2)
        {
            _log.InfoFormat(Log.GetPrefix() + format, arg0, arg1, arg2);
        }

        #endregion

        #region Warn

        public static void Warn(object message)
        {
            _log.Warn(Log.GetPrefix() + message);
        }

        public static void Warn(object message, Exception exception)
        {
            _log.Warn(Log.GetPrefix() + message, exception);
        }

        public static void WarnFormat(string format, object arg0)
        {
            _log.WarnFormat(Log.GetPrefix() + format, arg0);
        }

        public static void WarnFormat(string format, params object[] args)
        {
            _log.WarnFormat(Log.GetPrefix() + format, args);
        }

        public static void WarnFormat(IFormatProvider provider, string format,
            params object[] args)
        {
            _log.WarnFormat(provider, Log.GetPrefix() + format, args);
        }

        public static void WarnFormat(string format, object arg0, object arg1)
        {
            _log.WarnFormat(Log.GetPrefix() + format, arg0, arg1);
        }

        public static void WarnFormat(string format, object arg0, object arg1, object arg2)
        {
            _log.WarnFormat(Log.GetPrefix() + format, arg0, arg1, arg2);
        }

        #endregion

        #region Error

        /// <summary>
        /// GetLoRaBackChannelData uses these when a node's EUI is absent or doesn't decode to 8
        /// bytes.
        /// </summary>
        public static void Error(object message)
        {
            _log.Error(Log.GetPrefix() + message);
        }

        public static void Error(object message, Exception exception)
        {
            _log.Error(Log.GetPrefix() + message, exception);
        }

        public static void ErrorFormat(string format, object arg0)
        {
            _log.ErrorFormat(Log.GetPrefix() + format, arg0);
        }

        public static void ErrorFormat(string format, params object[] args)
        {
            _log.ErrorFormat(Log.GetPrefix() + format, args);
        }

        public static void ErrorFormat(IFormatProvider provider, string format,
            params object[] args)
        {
            _log.ErrorFormat(provider, Log.GetPrefix() + format, args);
        }

        public static void ErrorFormat(string format, object arg0, object arg1)
        {
            _log.ErrorFormat(Log.GetPrefix() + format, arg0, arg1);
        }

        public static void ErrorFormat(string format, object arg0, object arg1, object arg2)
        {
            _log.ErrorFormat(Log.GetPrefix() + format, arg0, arg1, arg2);
        }

        #endregion

        #region Fatal

        /// <summary>
        /// Fatal only writes the entry and doesn't stop the process.
        /// </summary>
        public static void Fatal(object message)
        {
            _log.Fatal(Log.GetPrefix() + message);
        }

        public static void Fatal(object message, Exception exception)
        {
            _log.Fatal(Log.GetPrefix() + message, exception);
        }

        public static void FatalFormat(string format, object arg0)
        {
            _log.FatalFormat(Log.GetPrefix() + format, arg0);
        }

        public static void FatalFormat(string format, params object[] args)
        {
            _log.FatalFormat(Log.GetPrefix() + format, args);
        }

        public static void FatalFormat(IFormatProvider provider, string format,
            params object[] args)
        {
            _log.FatalFormat(provider, Log.GetPrefix() + format, args);
        }

        public static void FatalFormat(string format, object arg0, object arg1)
        {
            _log.FatalFormat(Log.GetPrefix() + format, arg0, arg1);
        }

        public static void FatalFormat(string format, object arg0, object arg1, object arg2)
        {
            _log.FatalFormat(Log.GetPrefix() + format, arg0, arg1, arg2);
        }

        #endregion

        /// <summary>
        /// Converts the current UTC time through the system zone ID "Pacific Standard Time", which
        /// applies that zone's daylight rules, and formats it with the current culture's "f"
        /// pattern (full date, short time). If the host lacks that ID, TimeZoneInfo throws
        /// TimeZoneNotFoundException, and every log call then throws too.
        /// </summary>
        private static string GetPrefix()
        {
            DateTime pacificStandardTime = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(DateTime.UtcNow, "Pacific Standard Time");
            return String.Format("{0:f} PST - ", pacificStandardTime);
        }
    }
}
