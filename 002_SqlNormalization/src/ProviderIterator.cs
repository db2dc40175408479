/*
 * Collects rows for a request given either as a schema name string or as an AuthRequest.
 * StartReading attaches a RowCallback bound to a ResultBatch before starting the read through
 * ReaderFactory, and ReadRows returns what the batch holds.
 */
namespace SqlNormalization {
	#region ProviderIterator

	internal class ProviderIterator : IteratorBase {
		private ResultBatch _batch;

		public ProviderIterator(CacheStore _db, IDocumentStore _nSchema, object _obj, PropertyBag _paging) :
			base(_db, _nSchema, _obj, _paging) {

		}

		public override void StartReading() {
			ObjectDescriptor schema = null;
			if (P is string)
				schema = ReaderFactory.A((string)P);

			if ((schema != null || P is AuthRequest)) {
				_batch = new ResultBatch();

				((ConnectionStatement)p).e().dx(new RowCallback(_batch));
			}

			if (P is AuthRequest) {
				ReaderFactory.m(p, (AuthRequest)P, Q);
			} else if (schema != null) {
				ReaderFactory.R(p, schema, Q);
			}
		}

		public override ItemCollection<IPropertyBag> ReadRows() {
			ItemCollection<IPropertyBag> queries = null;

			if (_batch != null) {
				queries = _batch.TakeResults();
			}

			// Never returns null: with no batch or no results, an empty collection comes back.
			if (queries == null) {
				return new ItemCollection<IPropertyBag>();
			}

			return queries;
		}

		public override void Interrupt() {
			if (_batch != null) {
				_batch.TakeResults();
			}
		}
	}
	#endregion
}
