/*
 * Describes how results are sliced, by a RestrictionKind and a size. The constructor normalizes
 * the size, and Validate rejects TimeSpan.
 */
using System;

namespace SqlNormalization {

// 分割方法を表す.
internal partial class SlicingMode {

	public SlicingMode(RestrictionKind kind)
			: this(kind, -1) {
		}


	private int size = -1;
	private RestrictionKind kind = RestrictionKind.None;


	public SlicingMode(RestrictionKind kind, int size) {
		// Row and Block clamp a size of 0 or less to 1. Count keeps the size but becomes Row when
		// the size is 1. Other kinds leave the size at -1. For example, (Block, 0) gives Block(1),
		// and (Count, 1) gives Row(1), for which IsCountBased is false.
		if (kind == RestrictionKind.Row || kind == RestrictionKind.Block) {
			this.size = size;
			if (this.size <= 0) {
				this.size = 1;
				}
			}
		else if (kind == RestrictionKind.Count) {
			this.size = size;
			if (this.size == 1) {
				kind = RestrictionKind.Row;
				}
			}
		this.kind = kind;
		Validate(kind);
		}


	protected virtual void Validate(RestrictionKind kind) {
		if (kind == RestrictionKind.TimeSpan) {
			throw new Exception("Slicing type cannot be Restriction.TimeSpan in the SlicingMode instance. You need to create an instance of TimeSpanSlicingMode instead.");
			}
		}


	public bool HasMode() {
		return this.kind != RestrictionKind.None;
		}


	public bool IsRowBased() {
		return this.kind == RestrictionKind.Row || this.kind == RestrictionKind.Count;
		}


	public bool IsCountBased() {
		return this.kind == RestrictionKind.Count;
		}


	public bool IsBlockBased() {
		return this.kind == RestrictionKind.Block;
		}


	public int GetSize() {
		return this.size;
		}


	public override string ToString() {
		return "<SlicingMode:" + this.kind + "(" + this.size + ")>";
		}


	public override bool Equals(object obj) {
		return obj is SlicingMode && ((SlicingMode)obj).kind == this.kind && ((SlicingMode)obj).size == this.size;
		}
	}
}
