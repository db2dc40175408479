/*
 * Holds one enumerator; Reset calls pq on it and clears the field, so a second Reset does nothing.
 */
namespace SqlNormalization {
	using SqlNormalization;

	#region DisposableHolder

	internal class DisposableHolder : IReleasable {
		public IPropertyEnumerator Resource;

		public DisposableHolder(IPropertyEnumerator resource) {
			Resource = resource;
		}

		public void Reset() {
			if (Resource != null) {
				Resource.pq();
				Resource = null;
			}
		}
	}
	#endregion
}
