namespace SqlNormalization
{
	internal sealed class SegmentQueue
	{
		private Segment head = new Segment();
		private Segment tail = null;
		private int count = 0;
		private object syncRoot = new object();
		public SegmentQueue()
		{
		}
		public int GetCount()
		{
			return this.count;
		}
		public Segment PeekFirst()
		{
			return this.head.next;
		}
		public Segment Dequeue()
		{
			Segment first;
			lock(this.syncRoot)
			{
				first = this.PeekFirst();
				if(first != null)
				{
					this.RemoveSegment(first);
					first.next = null;
				}
			}
			return first;
		}
		public void InsertOrdered(Segment segment)
		{
			lock(this.syncRoot)
			{
				if(this.tail == null)
				{
					this.head.next = segment;
					segment.previous = this.head;
					segment.next = null;
					this.tail = segment;
					this.count++;
					return;
				}
				Segment position = this.tail;
				while(position != null)
				{
					if(position.GetTimestamp() == segment.GetTimestamp())
					{
						bool duplicate = false;
						for(Segment candidate = position; candidate != null && candidate.GetTimestamp() == segment.GetTimestamp(); candidate = candidate.previous)
						{
							if(candidate.GetDataLength() > 0 && candidate.GetDataLength() == segment.GetDataLength() && !segment.IsNul())
							{
								duplicate = true;
								break;
							}
						}
						if(duplicate)
						{
							position = null;
						}
						break;
					}
					if(position.GetTimestamp() < segment.GetTimestamp())
					{
						break;
					}
					position = position.previous;
				}
				if(position != null)
				{
					this.count++;
					if(position == this.tail)
					{
						position.next = segment;
						segment.previous = position;
						segment.next = null;
						this.tail = segment;
						return;
					}
					segment.next = position.next;
					segment.next.previous = segment;
					position.next = segment;
					segment.previous = position;
				}
			}
		}
		public void RemoveSegment(Segment segment)
		{
			lock(this.syncRoot)
			{
				if(segment == this.tail)
				{
					this.tail = segment.previous;
					if(this.tail == this.head)
					{
						this.tail = null;
					}
				}
				segment.previous.next = segment.next;
				if(segment.next != null)
				{
					segment.next.previous = segment.previous;
				}
				this.count--;
			}
		}
		public Segment RemoveUpTo(Segment start, long timestamp)
		{
			Segment current;
			lock(this.syncRoot)
			{
				current = start;
				while(current != null)
				{
					if(current.GetTimestamp() == timestamp)
					{
						this.RemoveSegment(current);
						break;
					}
					current = current.next;
				}
			}
			return current;
		}
		public void Clear()
		{
			this.head = new Segment();
			this.tail = null;
			this.count = 0;
		}
	}
}
