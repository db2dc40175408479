/*
 * Public event sink in which every method takes a SinkContext first. It has Begin, End and Reset,
 * plus events for text, requests, progress, size, settings, names, headers, warnings, values,
 * details, properties, status, queries, connects, errors, actions, output and exceptions.
 */
namespace SqlNormalization
{
    public interface IRecordSink
    {
        void Begin(SinkContext context);

        void OnText(SinkContext context, string text);

        /// <summary>
        /// Many events also carry ConnectionSettings before their text.
        /// </summary>
        void OnRequest(SinkContext context, ConnectionSettings settings, string text);

        /// <summary>
        /// Progress and size events carry a long amount. Another OnProgress overload takes only the
        /// context.
        /// </summary>
        void OnProgress(SinkContext context, long amount, string text);

        void OnSize(SinkContext context, long size, string text);

        /// <summary>
        /// OnSettings has forms with and without text. OnDetail has forms with and without
        /// ConnectionSettings.
        /// </summary>
        void OnSettings(SinkContext context, ConnectionSettings settings);

        void OnSettings(SinkContext context, ConnectionSettings settings, string text);

        void OnName(SinkContext context, string name);

        void OnHeader(SinkContext context, ConnectionSettings settings, string text);

        void OnWarning(SinkContext context, string message);

        void OnValue(SinkContext context, ConnectionSettings settings, string text);

        void OnDetail(SinkContext context, ConnectionSettings settings, string text);

        void OnProperty(SinkContext context, ConnectionSettings settings, string text);

        void OnStatus(SinkContext context, ConnectionSettings settings, string text);

        void OnQuery(SinkContext context, ConnectionSettings settings, string text);

        void End(SinkContext context);

        void OnConnect(SinkContext context, ConnectionSettings settings);

        void OnError(SinkContext context, int code, string message);

        void OnProgress(SinkContext context);

        void OnAction(SinkContext context, string text);

        void Reset(SinkContext context);

        void OnOutput(SinkContext context, string text);

        void OnException(SinkContext context, string message);

        void OnDetail(SinkContext context, string text);
    }
}
