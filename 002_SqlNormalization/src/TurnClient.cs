using System;
using System.Collections;

namespace SqlNormalization
{

	internal class TurnClient : StunClient
	{
		private StunMessage allocation = null;
		private int lifetime = 600;
		private long allocatedTime = 0L;
		private bool dontFragment = false;
		private bool evenPort = false;
		private bool evenPortReserveNext = false;
		private string reservationToken = "";
		private bool autoRefresh = true;
		private bool refreshing = false;
		private bool deleting = false;
		private ItemList dumpBuilder = new ItemList();
		private int allocationRetentionTime = 60;
		private int peerRetentionTime = 60;
		private int currentAction = 0;
		private int requestedLifetime = 0;
		private string peerHost = "";
		private int peerPort = 0;
		private string channelId = "";
		private byte[] data = EmptyBytes.Value;
		private bool extendedChannelRange = false;
		private int addressFamily = 0;
		private AttributeList permissions = new AttributeList();
		private Hashtable channels = new Hashtable();
		private TurnListener listener = null;
		public TurnClient(TurnListener listener, object owner) : base(listener, owner)
		{
			if(listener != null)
			{
				this.listener = listener;
			}
		}
		public override void ResetState()
		{
			this.allocation = null;
			this.lifetime = 600;
			this.allocatedTime = 0L;
			this.permissions.Clear();
			this.channels.Clear();
			this.dontFragment = false;
			this.evenPort = false;
			this.evenPortReserveNext = false;
			this.reservationToken = "";
			this.autoRefresh = true;
			this.deleting = false;
			this.requestedLifetime = 0;
		}
		internal override void Maintain(int interval)
		{
			base.Maintain(interval);
			if(this.currentAction != 0)
			{
				return;
			}
			if(!this.autoRefresh || this.refreshing)
			{
				return;
			}
			lock(this.SyncRoot)
			{
				if(this.allocation == null || this.RemainingLifetime() <= 0)
				{
					this.ReleaseAll();
				}
				else if(this.RemainingLifetime() <= this.allocationRetentionTime)
				{
					try
					{
						this.refreshing = true;
						base.Trace("Refreshing allocation.", "REQUEST");
						this.SendIndication(this.GetLifetime());
					}
					finally
					{
						this.refreshing = false;
					}
				}
			}
			lock(this.SyncRoot)
			{
				try
				{
					this.refreshing = true;
					AttributeList refreshedHosts = new AttributeList();
					IEnumerator keys = CollectionHelper.GetKeyEnumerator((Hashtable)this.channels.Clone());
					while(keys.MoveNext())
					{
						TurnChannel channel = (TurnChannel)CollectionHelper.GetValue(this.channels, keys.Current);
						if(channel.GetRemainingLifetime() <= 0)
						{
							this.RemoveChannel(channel);
						}
						else if(channel.IsAutoRefresh() && channel.GetRemainingLifetime() <= this.peerRetentionTime && !refreshedHosts.Contains(channel.GetPeerHost()))
						{
							refreshedHosts.Add(channel.GetPeerHost());
							base.Trace("Refreshing channel.", "REQUEST");
							this.CreateChannel(channel.GetPeerHost(), channel.GetPeerPort());
						}
					}
					for(int index = this.permissions.Count - 1; index >= 0; index--)
					{
						TurnPermission permission = (TurnPermission)this.permissions[index];
						if(permission == null)
						{
							continue;
						}
						if(permission.GetRemainingLifetime() <= 0)
						{
							this.RemovePermission(permission);
						}
						else if(permission.IsAutoRefresh() && permission.GetRemainingLifetime() <= this.peerRetentionTime && !refreshedHosts.Contains(permission.GetPeerHost()))
						{
							refreshedHosts.Add(permission.GetPeerHost());
							base.Trace("Refreshing permission.", "REQUEST");
							this.SetPassword(permission.GetPeerHost());
						}
					}
				}
				finally
				{
					this.refreshing = false;
				}
			}
		}
		public void RequestAllocation()
		{
			this.Execute(2);
		}
		public void SendIndication(int lifetime)
		{
			this.requestedLifetime = lifetime;
			this.Execute(1);
		}
		public string CreateChannel(string host, int port)
		{
			this.peerHost = host;
			this.peerPort = port;
			this.Execute(4);
			return this.channelId;
		}
		public void SetPassword(string hosts)
		{
			this.peerHost = hosts;
			this.Execute(3);
		}
		public void SendChannelData(string channel, byte[] payload)
		{
			this.channelId = channel;
			this.data = payload;
			this.Execute(6);
		}
		public void SendIndication(string host, int port, byte[] payload)
		{
			this.peerHost = host;
			this.peerPort = port;
			this.data = payload;
			this.Execute(5);
		}
		private void Execute(int action)
		{
			lock(this.SyncRoot)
			{
				if(this.currentAction != 0)
				{
					throw new AuthMechanismException(2000, "Busy performing current action.");
				}
				this.currentAction = action;
			}
			try
			{
				switch(action)
				{
				case 2:
					this.Allocate();
					break;
				case 1:
					this.Refresh(this.requestedLifetime);
					break;
				case 4:
					this.channelId = this.AllocateChannel(this.peerHost, this.peerPort);
					break;
				case 3:
					this.CreatePermission(this.peerHost);
					break;
				case 6:
					this.SendChannelDataCore(this.channelId, this.data);
					break;
				case 5:
					this.SendToPeer(this.peerHost, this.peerPort, this.data);
					break;
				}
			}
			finally
			{
				this.currentAction = 0;
			}
		}
		private void Allocate()
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			byte[] transport = new byte[]
			{
				17,
				0,
				0,
				0
			};
			lock(this.SyncRoot)
			{
				StunMessage request = new StunMessage();
				request.AddAttribute(25, transport);
				if(this.addressFamily == 1)
				{
					byte[] family = new byte[]
					{
						2,
						0,
						0,
						0
					};
					request.AddAttribute(23, family);
				}
				else if(this.addressFamily == 2)
				{
					byte[] family = new byte[]
					{
						2,
						0,
						0,
						0
					};
					request.AddAttribute(32768, family);
				}
				if(this.dontFragment)
				{
					request.AddEmptyAttribute(26);
				}
				request.AddLifetime(this.lifetime);
				if(!CryptoUtil.IsNullOrEmpty(this.reservationToken))
				{
					byte[] token = CryptoUtil.StringToBytes(this.reservationToken);
					request.AddAttribute(34, token);
				}
				else if(this.evenPort || this.evenPortReserveNext)
				{
					byte[] evenPortValue = new byte[1];
					if(this.evenPortReserveNext)
					{
						evenPortValue[0] = 128;
					}
					request.AddAttribute(24, evenPortValue);
				}
				base.GetExtraAttributes().Clear();
				base.GetExtraAttributes().AddRange(request.GetAttributes());
				this.BeginRequest();
				try
				{
					this.SendBindingRequest(3);
					this.WaitForResponse();
				}
				catch(AuthMechanismException ex)
				{
					if(ex.GetCode() != 401)
					{
						throw;
					}
					this.SendBindingRequest(3);
					this.WaitForResponse();
				}
				this.allocation = new StunMessage();
				this.allocation.CopyFrom(this.ResponseMessage);
				this.allocatedTime = ArrayUtil.CurrentTimeMillis() / 1000L;
				this.lifetime = this.ResponseMessage.GetLifetime();
				StunAttribute tokenAttribute = this.allocation.GetAttribute(34);
				if(tokenAttribute != null)
				{
					this.reservationToken = CryptoUtil.BytesToString(tokenAttribute.GetValue());
				}
			}
		}
		private void Refresh(int requested)
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			this.CheckAllocation();
			if(requested == 0)
			{
				this.deleting = true;
			}
			lock(this.SyncRoot)
			{
				StunMessage request = new StunMessage();
				request.AddLifetime(requested);
				base.GetExtraAttributes().Clear();
				base.GetExtraAttributes().AddRange(request.GetAttributes());
				this.SendBindingRequest(4);
				this.WaitForResponse();
				this.allocatedTime = ArrayUtil.CurrentTimeMillis() / 1000L;
				this.lifetime = this.ResponseMessage.GetLifetime();
				if(requested <= 0)
				{
					this.ReleaseAll();
				}
			}
		}
		private void SendToPeer(string host, int port, byte[] payload)
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			this.CheckAllocation();
			lock(this.SyncRoot)
			{
				if(this.autoRefresh && this.refreshing)
				{
					this.DoEvents();
				}
			}
			TurnPermission permission = this.FindPermission(host);
			if(permission == null)
			{
				throw new AuthMechanismException(2502, "Cannot find permission for peer:" + host);
			}
			if(permission.GetRemainingLifetime() <= 0)
			{
				this.RemovePermission(permission);
				throw new AuthMechanismException(2503, "The permission has expired.");
			}
			lock(this.SyncRoot)
			{
				StunMessage indication = new StunMessage();
				indication.AddAddressAttribute(18, host, port);
				if(this.dontFragment)
				{
					indication.AddEmptyAttribute(26);
				}
				indication.AddAttribute(19, payload);
				base.GetExtraAttributes().Clear();
				base.GetExtraAttributes().AddRange(indication.GetAttributes());
				base.SendIndication(6);
			}
		}
		private void CreatePermission(string hosts)
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			this.CheckAllocation();
			string[] peers = CryptoUtil.Split(hosts, ";", true);
			if(peers == null || peers.Length <= 0)
			{
				throw new AuthMechanismException("PeerHost is invalid.");
			}
			lock(this.SyncRoot)
			{
				base.GetExtraAttributes().Clear();
				StunMessage request = new StunMessage();
				for(int index = 0; index < peers.Length; index++)
				{
					request.AddAttribute(18, peers[index], 0, true);
				}
				base.GetExtraAttributes().AddRange(request.GetAttributes());
				this.SendBindingRequest(8);
				this.WaitForResponse();
				for(int index = 0; index < peers.Length; index++)
				{
					string peer = peers[index];
					TurnPermission permission = this.FindPermission(peer);
					if(permission == null)
					{
						permission = new TurnPermission();
						this.permissions.Add(permission);
					}
					permission.SetAutoRefresh(this.autoRefresh);
					permission.SetPeerHost(peer);
					long now = ArrayUtil.CurrentTimeMillis() / 1000L;
					permission.SetCreatedTime(now);
				}
			}
		}
		private void SendChannelDataCore(string channel, byte[] payload)
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			this.CheckAllocation();
			lock(this.SyncRoot)
			{
				if(this.autoRefresh && this.refreshing)
				{
					this.DoEvents();
				}
			}
			TurnChannel found = this.FindChannel(channel);
			if(found == null)
			{
				throw new AuthMechanismException(2504, "No channel found for channel id:" + channel);
			}
			if(found.GetRemainingLifetime() <= 0)
			{
				this.RemoveChannel(found);
				throw new AuthMechanismException(2505, "The channel has expired, please request again.");
			}
			int channelNumber = int.Parse(channel);
			byte[] frame = new byte[payload.Length + 4];
			frame[0] = (byte)(channelNumber >> 8 & 255);
			frame[1] = (byte)(channelNumber & 255);
			frame[2] = (byte)(payload.Length >> 8 & 255);
			frame[3] = (byte)(payload.Length & 255);
			ArrayUtil.Copy(payload, 0, frame, 4, payload.Length);
			this.SendData(frame);
		}
		private string AllocateChannel(string host, int port)
		{
			if(!this.IsConnected())
			{
				this.SetConnected(true);
			}
			this.CheckAllocation();
			string result;
			lock(this.SyncRoot)
			{
				StunMessage request = new StunMessage();
				request.AddAddressAttribute(18, host, port);
				Random random = new Random();
				int channelNumber = 0;
				IEnumerator keys = CollectionHelper.GetKeyEnumerator(this.channels);
				while(keys.MoveNext())
				{
					TurnChannel existing = (TurnChannel)CollectionHelper.GetValue(this.channels, keys.Current);
					if(existing.GetPeerHost().Equals(host) && existing.GetPeerPort() == port)
					{
						channelNumber = int.Parse(existing.GetChannelId());
						break;
					}
				}
				int maximum = this.extendedChannelRange ? 32767 : 20479;
				if(channelNumber == 0)
				{
					do
					{
						channelNumber = 16384 + (random.Next() & 65535) % (maximum - 16384 + 1);
					}
					while(this.channels.ContainsKey(channelNumber.ToString()));
				}
				request.AddChannelNumber(channelNumber);
				base.GetExtraAttributes().Clear();
				base.GetExtraAttributes().AddRange(request.GetAttributes());
				this.SendBindingRequest(9);
				this.WaitForResponse();
				TurnChannel channel = new TurnChannel();
				string id = channelNumber.ToString();
				channel.SetChannelId(id);
				channel.SetPeerHost(host);
				channel.SetPeerPort(port);
				channel.SetAutoRefresh(this.autoRefresh);
				long now = ArrayUtil.CurrentTimeMillis() / 1000L;
				channel.SetCreatedTime(now);
				CollectionHelper.Put(this.channels, id, channel);
				TurnPermission permission = this.FindPermission(host);
				if(permission == null)
				{
					permission = new TurnPermission();
					permission.SetAutoRefresh(this.autoRefresh);
					permission.SetPeerHost(host);
					this.permissions.Add(permission);
				}
				permission.SetCreatedTime(now + 300L);
				result = id;
			}
			return result;
		}
		private void ReleaseAll()
		{
			this.NotifyExpired(0, "", "", -1);
			this.allocation = null;
			this.channels.Clear();
			this.permissions.Clear();
		}
		private void RemovePermission(TurnPermission permission)
		{
			this.NotifyExpired(1, "", permission.GetPeerHost(), -1);
			this.permissions.Remove(permission);
		}
		private void RemoveChannel(TurnChannel channel)
		{
			this.NotifyExpired(2, channel.GetChannelId(), channel.GetPeerHost(), channel.GetPeerPort());
			this.channels.Remove(channel.GetChannelId());
		}
		private void WaitForResponse()
		{
			while(!this.IsValidResponse && this.IsPending)
			{
				this.DoEvents();
			}
			int messageType = this.ResponseMessage.GetMessageType();
			if(StunClient.IsSuccess(messageType))
			{
				return;
			}
			if(!StunClient.IsError(messageType))
			{
				throw new AuthMechanismException(2011, "Unknown response type: " + messageType);
			}
			if(this.ResponseMessage.GetErrorCode() != 437)
			{
				throw new AuthMechanismException(this.ResponseMessage.GetErrorCode(), this.ResponseMessage.GetErrorReason());
			}
			if(this.deleting)
			{
				this.NotifyLog(2, "Aloocation mismatch received when deleteing allocate.", "RESPONSE");
			}
			else
			{
				throw new AuthMechanismException(this.ResponseMessage.GetErrorCode(), "Please try with a other LocalPort or wait 2 minutes until the server giving up the previous one.");
			}
		}
		public int RemainingLifetime()
		{
			int remaining;
			if(this.allocation == null)
			{
				remaining = -1;
			}
			else
			{
				remaining = (int)(this.allocatedTime + this.GetLifetime() - ArrayUtil.CurrentTimeMillis() / 1000L);
			}
			return remaining;
		}
		public int GetLifetime()
		{
			return this.lifetime;
		}
		public override int GetMappedPort()
		{
			int port;
			if(this.allocation != null)
			{
				int[] portHolder = new int[1];
				this.allocation.GetRelayedAddress(portHolder);
				port = portHolder[0];
			}
			else
			{
				port = 0;
			}
			return port;
		}
		public override string GetMappedAddress()
		{
			string address;
			if(this.allocation != null)
			{
				address = this.allocation.GetRelayedAddress(null);
			}
			else
			{
				address = "";
			}
			return address;
		}
		public void SetLifetime(int value)
		{
			this.ChangePort(value);
		}
		public void SetUsername2(string value)
		{
			this.ChangeServer(value);
		}
		public string GetExtraAttributes()
		{
			string software;
			if(this.allocation != null)
			{
				software = this.allocation.GetSoftware();
			}
			else
			{
				software = "";
			}
			return software;
		}
		public void SetAutoRefresh(bool value)
		{
			this.autoRefresh = value;
		}
		protected internal override string GetPropertyValue(ParameterReader config)
		{
			string result = "";
			if(config.NameEquals("RemoteSoftware"))
			{
				if(config.IsGet())
				{
					result = this.GetExtraAttributes();
				}
			}
			else if(config.NameEquals("AllocationRetentionTime"))
			{
				if(config.IsGet())
				{
					result = this.allocationRetentionTime.ToString();
				}
				else
				{
					this.allocationRetentionTime = config.GetIntValue();
				}
			}
			else if(config.NameEquals("PeerRetentionTime"))
			{
				if(config.IsGet())
				{
					result = this.peerRetentionTime.ToString();
				}
				else
				{
					this.peerRetentionTime = config.GetIntValue();
				}
			}
			else if(config.NameEquals("AllocateAddressFamily"))
			{
				if(config.IsGet())
				{
					result = this.addressFamily.ToString();
				}
				else
				{
					this.addressFamily = config.GetIntValue();
				}
			}
			else if(config.NameEquals("DontFragment"))
			{
				if(config.IsGet())
				{
					result = this.dontFragment.ToString();
				}
				else
				{
					this.dontFragment = config.GetBoolValue();
				}
			}
			else if(config.NameEquals(""))
			{
				if(config.IsGet())
				{
					result = this.extendedChannelRange.ToString();
				}
				else
				{
					this.extendedChannelRange = config.GetBoolValue();
				}
			}
			else if(config.NameEquals("EvenPort"))
			{
				if(config.IsGet())
				{
					result = this.evenPort.ToString();
				}
				else
				{
					this.evenPort = config.GetBoolValue();
				}
			}
			else if(config.NameEquals("EvenPortReserveNext"))
			{
				if(config.IsGet())
				{
					result = this.evenPortReserveNext.ToString();
				}
				else
				{
					this.evenPortReserveNext = config.GetBoolValue();
				}
			}
			else if(config.NameEquals("ReservationToken"))
			{
				if(config.IsGet())
				{
					result = (this.reservationToken == null) ? "" : this.reservationToken;
				}
				else
				{
					this.reservationToken = config.GetStringValue();
				}
			}
			else
			{
				result = base.GetPropertyValue(config);
			}
			return result;
		}
		private void NotifyData(string host, int port, string channel, byte[] payload)
		{
			if(this.listener != null)
			{
				this.listener.OnDataReceived(host, port, channel, payload);
			}
		}
		private void NotifyExpired(int kind, string channel, string host, int port)
		{
			if(this.listener != null)
			{
				this.listener.OnExpired(kind, channel, host, port);
			}
		}
		protected internal override void HandleResponse(byte[] packet)
		{
			if(this.GetLogLevel() >= 3)
			{
				this.dumpBuilder.Reset();
				this.dumpBuilder.AppendBytes(packet);
				this.NotifyLog(3, this.dumpBuilder.GetText(), "RECEIVED");
			}
			if(StunClient.IsStunMessage(packet))
			{
				if(packet.Length < 4)
				{
					return;
				}
				int channelNumber = (int)packet[0] << 8 | (int)packet[1];
				string channel = channelNumber.ToString();
				this.NotifyLog(1, "Received channel[" + channel + "] data.", "RECEIVED");
				int length = ((int)packet[2] << 8 | (int)packet[3]);
				TurnChannel found = (TurnChannel)CollectionHelper.GetValue(this.channels, channel);
				if(found != null && length <= packet.Length - 4)
				{
					byte[] payload = CryptoUtil.Slice(packet, 4, length);
					this.NotifyData(found.GetPeerHost(), found.GetPeerPort(), channel, payload);
				}
			}
			else
			{
				base.HandleResponse(packet);
			}
		}
		private TurnPermission FindPermission(string host)
		{
			for(int index = 0; index < this.permissions.Count; index++)
			{
				TurnPermission permission = (TurnPermission)this.permissions[index];
				if(CryptoUtil.AreEqual(permission.GetPeerHost(), host))
				{
					return permission;
				}
			}
			return null;
		}
		private void CheckAllocation()
		{
			if(this.allocation == null)
			{
				throw new AuthMechanismException(2500, "Please request an allocation first.");
			}
			if(this.RemainingLifetime() <= 0)
			{
				this.allocation = null;
				this.NotifyExpired(0, "", "", -1);
				throw new AuthMechanismException(2501, "The allocation has expired, please request an allocation again.");
			}
		}
		private TurnChannel FindChannel(string channel)
		{
			return (TurnChannel)CollectionHelper.GetValue(this.channels, channel);
		}
		protected internal override void NotifyLog(int level, string message, string category)
		{
			if(this.GetLogLevel() >= level && this.listener != null)
			{
				this.listener.OnLog(level, message, category);
			}
		}
		public override void OnUnknownAttribute(int type, byte[] value, bool mandatory, bool[] handled)
		{
			if(this.listener != null)
			{
				this.listener.OnUnknownAttribute(type, value, mandatory, handled);
			}
		}
		public override void OnPeerAddressReceived(string host, int port, byte[] payload)
		{
			this.NotifyData(host, port, "", payload);
		}
		public override void OnPermissionsLoaded(string[] hosts, string[] channelIds, string[] ports, long[] lifetimes, byte[] extra)
		{
			if(this.listener != null)
			{
				this.listener.OnPermissionsLoaded(hosts, channelIds, ports, lifetimes, extra);
			}
		}
	}
}
