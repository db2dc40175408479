/*
 * Callback contract for warnings, info, binary chunks, disconnection, reconnection, closing,
 * received data and plain messages. None of the callbacks returns a value.
 */
namespace SqlNormalization
{
    internal interface IBlobWriter
    {
        void OnWarning(int code, string message);

        void OnInfo(string name, int code, string message);

        /// <summary>
        /// Binary events carry the bytes and a bool parameter named last.
        /// </summary>
        void OnBinaryEvent(byte[] data, bool last);

        void OnDisconnected(int code, string message);

        void OnReconnected(int code, string message);

        void OnClosed();

        void OnDataReceived(byte[] data, string subject, string issuer, string thumbprint, bool[] flags);

        void OnMessage(string message);
    }
}
