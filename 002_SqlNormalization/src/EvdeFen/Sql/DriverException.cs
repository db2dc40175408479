using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;

using SqlNormalization;

namespace EvdeFen.Sql {
	/// <summary>
	///   <p>
	///     An exception that represents an error in the driver.
	///   </p>
	/// 
	///   <p>
	///     Each <c>DriverException</c> has an associated error code.
	///     Error codes correspond to <a href="ErrorCodes.html">fixed
	///     numeric constants</a>, each of which consists of a well-known
	///     <c>ErrorCodes.GROUP_*</c> identifier in the most significant 16 bits
	///     and an <c>ErrorCodes.*</c> constant that identifies this particular
	///     class of error within the group.
	///   </p>
	/// 
	///   <p>
	///     When an error ocurrs, a well-known error code is automatically paired with a
	///     human-readable message and optionally a stack frame, properties, and a causal
	///     exception to form an <see cref="ErrorRecord"/>.  The <see cref="DriverException"/>
	///     class can contain one or more such records describing the nature
	///     of the error as it passes up the call stack.  Initially the exception contains
	///     only the first <see cref="ErrorRecord"/> that was added to it, but subsequent <see cref="Refine"/>
	///     calls add additional records to provide more context.  The collection of
	///     records thus forms a hierarchy of errors from the most general (at the bottom
	///     of the stack) to the most specific (at the top).
	///   </p>
	/// </summary>
	/// <seealso cref="ErrorCodes"/>
	/// <seealso cref="ErrorRecord"/>
	public
	class DriverException : CodedException {
		/// <summary>
		/// Records are held bottom first, so the last item is Top(), the most specific record; the
		/// constructors always add one, so the list is never empty.
		/// </summary>
		readonly ItemCollection<ErrorRecord> _records = new ItemCollection<ErrorRecord>();
		// null unless it has been specifically set, which overrides the one from the ErrorRecord stack
		string? _message = null;
		// null unless it has been specifically set, which overrides the one from the ErrorRecord stack
		ErrorBehavior? _behavior = null;
		// whether or not metadata calls should fail on this exception...
		bool _metadataFatal = true;

		public
		DriverException(ErrorRecord rc) : base(rc.Code().ToString(), rc.Message()) {
			_records.Add(rc);
		}

		public
		DriverException(ErrorRecord.Builder rcb) : this(rcb.Build()) { }

		public
		DriverException(ErrorSource src, int code, string msg) : this(new ErrorRecord(src, code, msg, ErrorRecord.GetCurrentStackFrame(1))) { }

		/// <summary>
		/// This constructor is private and is used only by Refine to wrap an exception that is not
		/// a DriverException.
		/// </summary>
		DriverException(ErrorRecord rc, Exception cause) : base(rc.Code().ToString(), rc.Message(), cause) {
			_records.Add(rc);
		}

		string GetMessageImpl() {
			// A primary message that is null or empty does not replace the top record's message.
			return !StringHelper.IsNullOrEmpty(_message) ? _message! : Top().Message();
		}

		public override
		string Message {
			get {
				return GetMessageImpl();
			}
		}

		/// <summary>
		/// Find the code for this exception --- it is easier than Top().Code() because Top() may not have
		/// a Code number, in which case the next one with a Code number is reported.
		/// </summary>
		public
		int Code() {
			// The walk goes from top to bottom, so the most specific non-zero vendor code wins;
			// for example, records with vendor codes 7 and 0 from bottom to top give 7.
			for (var i = _records.GetCount() - 1; i >= 0; i--) {
			   var rci = _records.ItemAt(i).VendorCode();
				if (rci != 0) return rci;
			}
			return Top().Code(); // .vendorCode() was 0 in all Records
		}
		public
		ErrorBehavior GetBehavior() {
			// This is null unless SetBehavior has been called, either directly or by Refine for a
			// wrapped credential or retry exception.
			return _behavior;
		}
		public
		DriverException SetBehavior(ErrorBehavior behavior) {
			_behavior = behavior;
			return this;
		}

		public
		bool IsFatalForMetadata() {
			return _metadataFatal;
		}
		public
		DriverException SetFatalForMetadata(bool value) {
			_metadataFatal = value;
			return this;
		}

		/// <summary>
		/// The message set overriding the ErrorRecord, or null if it was not set.
		/// </summary>
		public
		string? GetPrimaryMessage() {
			return _message;
		}
		public
		DriverException SetPrimaryMessage(string message) {
			_message = message;
			return this;
		}

		/// <summary>
		///   Searches the records, starting with Top() and progressively decreasing in level of detail,
		///   until it finds a property with the name given that is not null.
		/// </summary>
		public
		string? FindFirstProperty(string name) {
			// The most specific record that has the property wins, even when a lower record holds
			// a different value.
			for (var i = _records.GetCount() - 1; i >= 0; i--) {
				var gfp = _records.ItemAt(i).FindProperty(name);
				if (gfp != null) return gfp;
			}
			return null;
		}

		/// <summary>
		///   Returns an enumeration of the records, starting with Bottom() and progressively increasing
		///   level of detail.
		/// </summary>
		public
		IEnumerable<ErrorRecord> RecordsBottomToTop() {
			return _records;
		}

		/// <summary>
		///   Returns an enumeration of the records, starting with Top() and progressively decreasing
		///   level of detail.
		/// </summary>
		public
		IEnumerable<ErrorRecord> RecordsTopToBottom() {
			// A new reverse iterator is made on each call, so every enumeration starts at the top.
			return new ReverseListIterator<ErrorRecord>(_records);
		}

		/// <summary>
		///   Passes the message and then every record, from most specific (top) to least specific
		///   (bottom), to the visitor.
		/// </summary>
		public
		void Visit(IErrorRecordVisitor visitor) {
			visitor.VisitMessage(GetMessageImpl());
			foreach (var rc in RecordsTopToBottom()) {
				visitor.VisitRecord(rc.Source()+"", rc.Code(), rc.Message(), rc.StackFrame(), rc.CloneProperties());
			}
		}
		public
		ErrorRecord Top() {
			// This throws only if the list were empty, which the constructors prevent.
			return _records.ItemAt(_records.GetCount() - 1);
		}
		public
		ErrorRecord Bottom() {
			return _records.ItemAt(0);
		}

		/// <summary>
		///   Adds a record to a DriverException
		/// </summary>
		public static
		DriverException Refine(DriverException ex, ErrorRecord rec) {
			// The record is added to the given exception in place, so every holder of that
			// exception sees the new top record.
			ex._records.Add(rec);
			return ex;
		}
		/// <summary>
		///   Defines an exception in the chain above the given exception ex, using the new- record to say
		///   why this is happening at the stack point of the current call.  This can be part of an
		///   existing DriverException, which is extended by the new record, or it can be wrapped in a
		///   new DriverException, which encloses the exception with the record...  in the case of
		///   generic exceptions...  In the case that ex is an DriverException already, then the record is
		///   added to the stack (i.e. it is the more specific.  if it isnt, then it wraps the ex
		///   exception in a new DriverException.
		/// </summary>
		public static
		DriverException Refine(Exception ex, ErrorRecord rec) {
			DriverException re;
			// Behaviours are set only when a foreign exception is wrapped; an existing
			// DriverException keeps its behaviour.
			if (ex is DriverException) {
				re = Refine((DriverException)ex, rec);
			}
			else {
				re = new DriverException(rec, ex);
				// OAuth and credential-file refresh are tested before the general credential
				// refresh, so if they are subtypes of it, the more specific behaviour is chosen.
				if (ex is OAuthRefreshRequiredException) {
					re.SetBehavior(new ErrorBehavior.RefreshOAuth());
				}
				else if (ex is CredentialFileRefreshRequiredException) {
					re.SetBehavior(new ErrorBehavior.RefreshCredentialFile());
				}
				else if (ex is CredentialRefreshRequiredException) {
					re.SetBehavior(new ErrorBehavior.RefreshCredential());
				}
				else if (ex is RetryRequiredException) {
					var exx = (RetryRequiredException)ex;
					var rtry = new ErrorBehavior.Retry();
					// The wait time, request limit and matched retry config are copied from the
					// exception, so the retry behaviour does not depend on it afterwards.
					rtry.retryWaitTimeMs = exx.GetRetryWaitTimeMs();
					rtry.maximumRequests = exx.GetMaximumRequests();
					rtry.matchedRetryConfig = exx.GetMatchedRetryConfig();
					re.SetBehavior(rtry);
				}
			}
			return re;
		}
		/// <summary>
		///   For one case where we would otherwise have to write <c>new ErrorRecord.Builder...</c> twice.
		/// </summary>
		public static
		DriverException Refine(Exception ex, ErrorRecord.Builder recb) {
			return Refine(ex, recb.Build());
		}

		/// <summary>
		///   Log the exception to the class logger, but only if logging is enabled.
		/// </summary>
		public
		void Log(ILogger? logger, ILogModule module) {
			// A null logger or a disabled Error level means nothing is logged, and Format is not
			// called.
			var usable = logger != null && logger.IsEnabled(LogLevel.Error, module);
			if (!usable) return;
			logger.Log(LogLevel.Error, module, Format(false));
		}
		/// <summary>
		///   Converts the chain of records to a string, from most specific (top) to least specific
		///   (bottom), one record per line; if compact is true, only the top record is written.
		/// </summary>
		public
		string Format(bool compact) {
			var re = new SqlTextBuilder();
			if (compact) {
				Top().Format(re, false);
			}
			else {
				for (var i = _records.GetCount() - 1; i >= 0; i--) {
					// The line break goes before every record except the first one written, so
					// there is no leading or trailing line break.
					if (i < _records.GetCount() - 1) re.Append("\r\n");
					_records.ItemAt(i).Format(re, true);
				}
			}
			return re.ToString();
		}
		public override
		string ToString() {
			return Format(true);
		}

		/// <summary>
		/// A list iterator that goes through the list in reverse order, but does not support setting the
		/// index to a specific location.
		/// </summary>
		private sealed
		class ReverseListIterator<T> : IEnumerable<T>, IEnumerator<T> {
			readonly ItemCollection<T> _list;
			int _index;
			public
			ReverseListIterator(ItemCollection<T> list) {
				_list = list;
				// The index starts one past the last item; MoveNext must run once before Current
				// is valid.
				_index = list.GetCount();
			}
			public
			IEnumerator<T> GetEnumerator() {
				// Each enumeration gets a fresh copy, so enumerating the same object again starts
				// over from the top.
				return Copy();
			}
			public
			void Dispose() { }
			public
			void Reset() {
				// Reset is not supported; enumerate again through GetEnumerator.
				throw new NotSupportedException();
			}
			public
			T Current {
				get {
					return _list[_index];
				}
			}
			IEnumerator IEnumerable.GetEnumerator() {
				return GetEnumerator();
			}
			Object IEnumerator.Current {
				get {
					return Current;
				}
			}
			public
			bool MoveNext() {
				bool re;
				// Stops at index 0, so the first item is visited last; an empty list yields
				// nothing.
				if (_index == 0) {
					re = false;
				}
				else {
					_index--;
					re = true;
				}
				return re;
			}

			ReverseListIterator<T> Copy() {
				return new ReverseListIterator<T>(_list);
			}
		}
	} // class DriverException
}
