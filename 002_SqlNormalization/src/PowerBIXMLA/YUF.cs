/*
 * Forwards written bytes to a YNo target through X with the flag false; NB makes a final
 * zero-length X call with the flag true, then calls qv if closeTarget was set.
 */
using System;
using System.Data.CData.PowerBIXMLA;
namespace SqlNormalization.PowerBIXMLA {
    internal sealed class YUF : DwS {
        private YNo target;
        private bool closeTarget = false;
        public YUF(YNo target, bool closeTarget) {
            this.target = target;
            this.closeTarget = closeTarget;
        }
        public override void zc(int value) {
            YUF self = this;
            byte[] buffer = new byte[1];
            // Keeps only the low eight bits, so 300 is written as 44.
            buffer[0] = (byte)value;
            self.VW(buffer, 0, 1);
        }
        public override void VW(byte[] buffer, int offset, int count) {
            this.target.X(buffer, offset, count, false);
        }
        public override void NB() {
            try {
                try
                {
                    this.target.X(UHG.dgx, 0, 0, true);
                }
                catch (Exception x)
                {
                    // Failures of the final call surface wrapped in DIA.
                    throw new DIA(x);
                }
            }
            finally {
                // Runs even if the final call throws.
                if (this.closeTarget)
                {
                    this.target.qv();
                }
            }
        }
    }
}
