namespace SqlNormalization.PowerBIXMLA
{
	using System;
	using System.Net.Sockets;
	using System.Security.Cryptography.X509Certificates;
	using nsoftware.Sys.Internal.Public;

	internal sealed class QosHelper
	{
		public static void UpdateQos(Socket firstSocket, Socket secondSocket, ref IntPtr qosHandle, short dscp, ref int flowId, int ecn)
		{
			bool dscpOrECN = dscp != 0 ||
			                 ecn != 0;
			// When both DSCP and ECN are zero, no marking is requested, so qosHandle and flowId
			// are left unchanged.
			if (dscpOrECN)
			{
				NSSystem.UpdateQOS(firstSocket, secondSocket, null, ref qosHandle, dscp, ref flowId, ecn);
			}
		}

		public static void CloseQosHandle(ref IntPtr qosHandle)
		{
			bool hValueSet = qosHandle != IntPtr.Zero;

			if (hValueSet)
			{
				NSSystem.QOSCloseHandle(qosHandle);
				// Resetting to zero makes a repeated call a no-op, so the same handle is never
				// closed twice.
				qosHandle = IntPtr.Zero;
			}
		}
	}
}
