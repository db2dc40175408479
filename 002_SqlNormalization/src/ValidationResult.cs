/*
 * Immutable outcome of a check: success carries no message and no flag, while failure carries a
 * message and a flag that Failure always sets to false. The private constructor means instances
 * come only from the three static factories.
 */
namespace SqlNormalization {
	internal class ValidationResult {
		private readonly bool success;

		private readonly string message;

		private readonly bool flagged;

		public static ValidationResult Success() {
			return new ValidationResult(true, null, false);
		}

		public static ValidationResult Failure(string message) {
			return FailureWithFlag(message, false);
		}

		public static ValidationResult FailureWithFlag(string message, bool flagged) {
			return new ValidationResult(false, message, flagged);
		}

		private ValidationResult(bool success, string message, bool flagged) {
			this.success = success;
			this.message = message;
			this.flagged = flagged;
		}

		public bool IsSuccess() {
			return success;
		}

		public string GetMessage() {
			return message;
		}

		public bool IsFlagged() {
			return flagged;
		}
	}
}
