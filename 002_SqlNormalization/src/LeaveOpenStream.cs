using System;

namespace SqlNormalization
{
    /// <summary>
    /// Stream that passes every written byte range on to the given CompressionEngine.
    /// </summary>
    internal sealed class LeaveOpenStream : EdiStream
    {
        private CompressionEngine _engine;

        private bool _ownsEngine = false;

        public LeaveOpenStream(CompressionEngine engine, bool ownsEngine)
        {
            _engine = engine;
            // When ownsEngine is true, Close calls the engine's dH after its final call; when
            // false, the engine is left for the caller.
            _ownsEngine = ownsEngine;
        }

        public override void WriteByte(int value)
        {
            LeaveOpenStream self = this;
            // Wraps the single byte in a one-element array so it takes the same path as Write.
            byte[] buffer = new byte[1];
            buffer[0] = (byte)value;
            self.Write(buffer, 0, 1);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _engine.H(buffer, offset, count, false);
        }

        public override void Close()
        {
            try
            {
                try
                {
                    // Sends a zero-length range with the last argument true, unlike Write, which
                    // always passes false.
                    _engine.H(EmptyBytes.b, 0, 0, true);
                }
                catch (Exception ex)
                {
                    throw new AuthMechanismException(ex);
                }
            }
            finally
            {
                // Runs even when the call above throws, so an owned engine still gets dH.
                bool keepEngine = !_ownsEngine;
                if (!keepEngine)
                {
                    _engine.dH();
                }
            }
        }
    }
}
