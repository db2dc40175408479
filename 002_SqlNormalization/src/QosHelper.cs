/*
 * Updates QOS on a socket pair through NSSystem and later closes the QOS handle.
 */
using System;
using System.Net.Sockets;
using nsoftware.Sys.Internal.Public;

namespace SqlNormalization
{
    internal sealed class QosHelper
	{
        // Update QOS
        public static void ApplyQos(Socket localSocket, Socket remoteSocket, ref IntPtr qosHandle, short trafficType, ref int flowId, int flags)
		{
			// Zero traffic type with zero flags skips the update, leaving handle and flow id
			// unchanged.
			bool skip = trafficType == 0 && flags == 0;
			if (!skip)
			{
				NSSystem.UpdateQOS(localSocket, remoteSocket, null, ref qosHandle, trafficType, ref flowId, flags);
			}
		}
		// Close QOS Handle
		public static void ReleaseHandle(ref IntPtr qosHandle)
		{
			bool isClosed = !(qosHandle != IntPtr.Zero);
			if (!isClosed)
			{
				NSSystem.QOSCloseHandle(qosHandle);
				// Zeroing the handle makes repeated release calls do nothing.
				qosHandle = IntPtr.Zero;
			}
		}
    }
}
